Public Class DkmSLib

    ''' <summary>
    ''' Matching ignores case, so "Empty" or "EMPTY" give Guid.Empty; any other text gives a new
    ''' random Guid, and Nothing throws on ToLower.
    ''' </summary>
    Public Shared Function GetGuid(ByVal text As String) As System.Guid
        If text.ToLower = "empty" Then
            Return System.Guid.Empty
        Else
            Return System.Guid.NewGuid
        End If
    End Function
    ''' <summary>
    ''' Returns the file's MD5 as 32 lowercase hex characters, or empty text if the file is absent
    ''' or reading fails.
    ''' </summary>
    Public Shared Function md5File(ByVal filename As String) As String
        Dim info As System.IO.FileInfo = New System.IO.FileInfo(filename)
        If info.Exists Then
            Dim md5 As Security.Cryptography.MD5CryptoServiceProvider = New Security.Cryptography.MD5CryptoServiceProvider()
            Dim stream As System.IO.Stream = Nothing
            Try
                stream = New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
                Dim code() As Byte = md5.ComputeHash(stream)
                Dim md5code As String
                md5code = ""
                Dim i As Integer
                For i = 0 To code.Length - 1
                    ' "x2" pads each byte to two digits, so byte 10 becomes "0a".
                    md5code = md5code + code(i).ToString("x2")
                Next
                Return md5code
            Catch ex As Exception
                MsgBox(ex.Message)
                Return ""
            Finally
                ' Stream is still Nothing if opening failed; Finally closes it on every return
                ' path.
                If Not (stream Is Nothing) Then
                    stream.Close()
                End If
            End Try
        Else
            Return ""
        End If
    End Function
End Class
