Imports System.IO

<System.Runtime.InteropServices.ProgIdAttribute("Far.Plugin.NET.vb")> _
<System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDispatch)> _
<System.Runtime.InteropServices.GuidAttribute("74895B3D-45B4-4A47-BAB3-EAD6E72A7D44")> _
Public Class Hello

	''' <summary>
	''' Host object that receives the plugin's menu item, prefix handlers, messages, clipboard text,
	''' editor inserts and panel queries; it must be set before any handler runs.
	''' </summary>
	Private m_Far As Object
	''' <summary>
	''' The "###" placeholder is swapped for the current user name by the Name getter.
	''' </summary>
	Private m_Name As String = "Hello from VB.NET, ###!!"
    ''' <summary>
    ''' The three prefixes are handed to the host in the Far setter, each paired with the handler
    ''' that receives the prefixed command text.
    ''' </summary>
    Private m_PrfxJS As String = "js7"
    Private m_PrfxGuid As String = "guid"
    Private m_PrfxMd5 As String = "md5n"

    ''' <summary>
    ''' The extension is appended to a file name to create a digest file and is checked for in
    ''' ProcessMd5 to decide whether to test a digest.
    ''' </summary>
    Private md5digExt As String = ".md5dig"

	''' <summary>
	''' The registered menu item is kept here so that clearing the Far property can unregister the
	''' same object.
	''' </summary>
	Private m_Item As Object

	Public Property Far() As Object
		Get
			Return m_Far
		End Get
		Set(ByVal Value As Object)
			' Assigning Nothing or DBNull detaches the plugin; any other value attaches it and
			' registers everything.
			If IsDBNull(Value) Or IsNothing(Value) Then
				' unregister the menu item

				Try
					m_Far.UnregisterPluginsMenuItem(m_Item)
				Catch err As Exception
					MsgBox(err.Message)
				End Try
			Else

				Try
					m_Far = Value
				Catch err As Exception
					MsgBox(err.Message, MsgBoxStyle.Critical, "Error in NET-Plug")
				End Try

				' The menu item is created, named and given its open handler before it is
				' registered, so the host shows it with a caption and can route selections to
				' OnOpenItem.
				m_Item = m_Far.CreatePluginsMenuItem()
				m_Item.Name = Name
				m_Item.OnOpen.Add(New Far.NET.HandlerWithTwoArg(New Far.NET.PluginsMenuItemOnOpenDelegate(AddressOf OnOpenItem)))
				m_Far.RegisterPluginsMenuItem(m_Item)

				m_Far.RegisterPrefix(m_PrfxJS, New Far.NET.HandlerWithOneArg(New Far.NET.FarOnPrefixDelegate(AddressOf ProcessJsNet)))
                m_Far.RegisterPrefix(m_PrfxGuid, New Far.NET.HandlerWithOneArg(New Far.NET.FarOnPrefixDelegate(AddressOf GuidToClipboard)))
                m_Far.RegisterPrefix(m_PrfxMd5, New Far.NET.HandlerWithOneArg(New Far.NET.FarOnPrefixDelegate(AddressOf ProcessMd5)))
			End If
		End Set
	End Property

	Public Property Name() As String
		Get
			' With user name "user", the default text becomes "Hello from VB.NET, user!!".
			Return m_Name.Replace("###", Environment.UserName)
		End Get
		Set(ByVal Value As String)
			m_Name = Value
		End Set
	End Property

    ''' <summary>
    ''' Editor menu: the Selected value is the zero-based position of the chosen item, so 0 to 3
    ''' follow the order of the Items.Add calls.
    ''' </summary>
    Protected Sub OnOpenFromEditor(ByVal anItem As Object)
        Dim menu As Object = m_Far.CreateObject("Menu")
        menu.Title = "What 2 do"
        menu.Items.Add("0. Say 'Hello'")
        menu.Items.Add("1. Insert Guid")
        menu.Items.Add("2. Insert Date")
        menu.Items.Add("3. S_S run")

        menu.AutoAssignHotkeys = True
        menu.WrapCursor = True

        If menu.Show Then
            If menu.Selected = 0 Then
                ' Passing 777 matches neither 5 nor 1, so OnOpenItem falls through to showing the
                ' item name with "(777)" in the title.
                OnOpenItem(anItem, 777)
            End If

            If menu.Selected = 1 Then
                m_Far.Editor.Insert(DkmS.DkmSLib.GetGuid("").ToString)
            End If

            If menu.Selected = 2 Then
                m_Far.Editor.Insert(GetDate())
            End If

            If menu.Selected = 3 Then
                m_Far.Msg("Это заготовка на будущее..." & vbCrLf & "Пользуйтесь скриптовой версией.", "Вызов SuperScript")
            End If
        End If
    End Sub

    Protected Sub OnOpenFromPanels(ByVal anItem As Object)
        Dim menu As Object = m_Far.CreateObject("Menu")
        menu.Title = "What 2 do"
        menu.Items.Add("0. Say 'Hello'")
        menu.Items.Add("1. md5-checksum")

        menu.AutoAssignHotkeys = True
        menu.WrapCursor = True

        If menu.Show Then
            If menu.Selected = 0 Then
                OnOpenItem(anItem, 777)
            End If

            If menu.Selected = 1 Then
                ProcessMd5()
            End If

        End If
    End Sub

    ''' <summary>
    ''' The result starts as the current time in the picker's custom format and is replaced by the
    ''' picked date in the long date pattern only when the dialog closes with OK.
    ''' </summary>
    Function GetDate() As String
        Dim d As New dtpick()

        d.ShowDialog()

        GetDate = Now().ToString(d.picker.CustomFormat)

        If d.DialogResult = System.Windows.Forms.DialogResult.OK Then
            GetDate = d.picker.Value.ToString(New System.Globalization.DateTimeFormatInfo().LongDatePattern)
        End If

        d.Dispose()
        d = Nothing
    End Function

	''' <summary>
	''' From selects the menu: 5 opens the editor menu, 1 the panel menu, and any other value shows
	''' a message.
	''' </summary>
	Protected Sub OnOpenItem(ByVal anItem As Object, ByVal From As Integer)
        If From = 5 Then 'from Editor
            OnOpenFromEditor(anItem)
        Else
            If From = 1 Then
                OnOpenFromPanels(anItem)
            Else

                m_Far.Msg(anItem.Name, ".NET (" & From & ")")

            End If
        End If
	End Sub

    Protected Sub ProcessJsNet(ByVal Command As String)
        ' The ScriptRunner is built from the host and the command text and runs it at once.
        Dim c As New js4far.ScriptRunner(m_Far, Command)

        c = Nothing
    End Sub

    Protected Sub GuidToClipboard(ByVal text As String)
        ' The text after the prefix goes to GetGuid, and the result is placed on the host
        ' clipboard as a string.
        m_Far.Clipboard = DkmS.DkmSLib.GetGuid(text).ToString
    End Sub

    ''' <summary>
    ''' An existing file named with the digest extension is tested against the file whose name lacks
    ''' it. Any other existing file that can be read gets a new digest file. An empty name means the
    ''' panel selection is processed.
    ''' </summary>
    Protected Sub ProcessMd5(ByVal FileName As String)
        If FileName <> "" Then

            Dim fi As FileInfo
            Dim f As String
            Dim re As New System.Text.RegularExpressions.Regex(md5digExt & "$")

            Dim cr, md1 As String
            Dim fiDig As FileInfo

            fi = New FileInfo(FileName)

            If fi.Exists Then
                If fi.Extension = md5digExt Then
                    ' The regex is anchored at the end, so "a.txt.md5dig" becomes "a.txt".
                    f = re.Replace(FileName, "")

                    fiDig = New FileInfo(f)

                    If fiDig.Exists Then
                        Dim reader As StreamReader = New StreamReader(fi.FullName, System.Text.Encoding.ASCII)
                        ' The whole file is read and lowercased. It must equal md5File's result
                        ' exactly, so extra characters such as a trailing line break make the test
                        ' report failure.
                        cr = reader.ReadToEnd.ToLower()

                        reader.Close()

                        If cr <> "" Then
                            md1 = DkmS.DkmSLib.md5File(fiDig.FullName)

                            ' md5File gives empty text when the file cannot be read, after showing why.
                            If md1 <> "" Then
                                m_Far.Msg("Test for file [" & f & "] " & IIf(cr = md1, "successful", "failed"), "md5.NET")
                            End If
                        Else
                            m_Far.Msg("File [" & FileName & "] contains no digest", "md5.NET")
                        End If
                    Else
                        m_Far.Msg("File [" & f & "] not found", "md5.NET")
                    End If
                Else
                    ' For "a.txt", the digest is written to "a.txt.md5dig", replacing any existing
                    ' file because append is False.
                    Dim digName As String = FileName & md5digExt
                    Dim digString As String = DkmS.DkmSLib.md5File(FileName)
                    ' An unreadable file gives empty text, and md5File has shown why; nothing is written.
                    If digString = "" Then Exit Sub

                    Dim fs As New StreamWriter(digName, False)
                    Try
                        fs.Write(digString)
                        fs.Close()

                        m_Far.Msg("File [" & digName & "] created", "md5.NET")

                        ' The new digest is also copied to the clipboard, but only after the write
                        ' succeeds.
                        m_Far.Clipboard = digString
                    Catch e As Exception
                        m_Far.Msg(e.Message, "md5.NET: Error")
                    End Try
                End If

            Else
                m_Far.Msg("File [" & FileName & "] not found", "md5.NET")
            End If
        Else
            ' A prefix command with no file name falls back to the current panel.
            ProcessMd5()
        End If
    End Sub

    ''' <summary>
    ''' Checksums every selected non-folder item by name. When nothing is selected, the item under
    ''' the cursor is used instead, unless it is a folder.
    ''' </summary>
    Protected Sub ProcessMd5()
        If m_Far.Panel.Selected.Size <> 0 Then
            For i As Integer = 0 To m_Far.Panel.Selected.Size - 1
                If Not m_Far.Panel.Selected.Item(i).IsFolder Then
                    ProcessMd5(m_Far.Panel.Selected.Item(i).Name)
                End If
            Next
        Else
            If Not m_Far.Panel.Current.IsFolder Then
                ProcessMd5(m_Far.Panel.Current.Name)
            End If
        End If
    End Sub

End Class
