/*
 * Runs a script for the host. The constructor takes the host object and an argument, tries to read
 * the argument as a file path, and uses the argument itself as the script text when reading fails.
 * The script is evaluated inside the constructor's own stack frame, so it can see and change the
 * constructor's locals, which are copied into the frame before evaluation and back out after it.
 * Any exception the evaluation throws is caught and passed to ShowError, which builds a message
 * box through the host object. Every engine call goes through GetEngine, which creates the engine
 * lazily.
 */
namespace js4far {
    [System.Serializable]
    public class ScriptRunner : Microsoft.JScript.INeedEngine {
        /// <summary>
        /// Host object, set at the start of the constructor before anything can fail; ShowError
        /// calls CreateObject on it, so it must be set before an error is shown.
        /// </summary>
        public object Far;
        /// <summary>
        /// Not serialized, so a deserialized runner has a null engine and GetEngine creates a new
        /// one on first use.
        /// </summary>
        [System.NonSerialized]
        private Microsoft.JScript.Vsa.VsaEngine engine;
        [Microsoft.JScript.JSFunctionAttribute(Microsoft.JScript.JSFunctionAttributeEnum.HasStackFrame)]
        public ScriptRunner(object __far, string __args) {
            // The eight slot indexes declared here (0 to 7) are the ones used by every localVars
            // copy below, so the order of this list and of those assignments must stay in step.
            Microsoft.JScript.StackFrame.PushStackFrameForMethod(this, new Microsoft.JScript.JSLocalField[]{new Microsoft.JScript.JSLocalField("__far", typeof(object).TypeHandle, 0), new Microsoft.JScript.JSLocalField("__args", typeof(string).TypeHandle, 1), new Microsoft.JScript.JSLocalField("__wasFile", typeof(bool).TypeHandle, 2), new Microsoft.JScript.JSLocalField("__src", typeof(string).TypeHandle, 3), new Microsoft.JScript.JSLocalField("__stream", typeof(System.IO.StreamReader).TypeHandle, 4), new Microsoft.JScript.JSLocalField("_:0", typeof(object).TypeHandle, 5), new Microsoft.JScript.JSLocalField("__rte:1", typeof(System.Exception).TypeHandle, 6), new Microsoft.JScript.JSLocalField("return value", typeof(object).TypeHandle, 7)}, ((Microsoft.JScript.INeedEngine)this).GetEngine());
            bool wasFile;
            string source;
            System.IO.StreamReader stream = null;
            object readError = null;
            System.Exception runtimeError = null;
            object returnValue = null;
            // The outer finally pops the frame pushed above on every exit, including when
            // ShowError itself throws.
            try {
                wasFile = false;
                source = "";
                Far = __far;
                try {
                    try {
                        // Any exception here, such as a missing file or text that is not a valid
                        // path, only leaves wasFile false.
                        stream = System.IO.File.OpenText(__args);
                        source = stream.ReadToEnd();
                        wasFile = true;
                    } catch (System.Exception ex) {
                        // The read failure is stored and passed to the script in slot 5 but is
                        // never shown, so a failed read is silent.
                        readError = Microsoft.JScript.Try.JScriptExceptionValue(ex, ((Microsoft.JScript.INeedEngine)this).GetEngine());
                    }
                } finally {
                    // ToBoolean is true only for a non-null stream; when OpenText threw, stream is
                    // still null and Close is skipped.
                    if (Microsoft.JScript.Convert.ToBoolean(stream, true)) {
                        stream.Close();
                    }
                }
                // Example: the argument "Far.Message('hi')" names no readable file, so those
                // characters themselves become the script.
                if (!wasFile) {
                    source = __args;
                }
                try {
                    // Evaluated code reads and writes these slots as named variables, so the
                    // current C# values must be in the frame first.
                    object[] localsIn = ((Microsoft.JScript.StackFrame)((Microsoft.JScript.INeedEngine)this).GetEngine().ScriptObjectStackTop()).localVars;
                    localsIn[0] = __far;
                    localsIn[1] = __args;
                    localsIn[2] = wasFile;
                    localsIn[3] = source;
                    localsIn[4] = stream;
                    localsIn[5] = readError;
                    localsIn[6] = runtimeError;
                    localsIn[7] = returnValue;
                    Microsoft.JScript.Eval.JScriptEvaluate(source, ((Microsoft.JScript.INeedEngine)this).GetEngine());
                    // Reads back what the script may have reassigned; for example, a script that
                    // sets __wasFile to 0 leaves wasFile false here.
                    object[] localsOut = ((Microsoft.JScript.StackFrame)((Microsoft.JScript.INeedEngine)this).GetEngine().ScriptObjectStackTop()).localVars;
                    __far = localsOut[0];
                    __args = Microsoft.JScript.Convert.ToString(localsOut[1], true);
                    wasFile = Microsoft.JScript.Convert.ToBoolean(localsOut[2], false);
                    source = Microsoft.JScript.Convert.ToString(localsOut[3], true);
                    stream = (System.IO.StreamReader)localsOut[4];
                    readError = localsOut[5];
                    runtimeError = (System.Exception)localsOut[6];
                    returnValue = localsOut[7];
                } catch (System.Exception ex) {
                    // The copy-back above is skipped, so the locals keep their values from before
                    // evaluation, apart from runtimeError.
                    runtimeError = ex;
                    ShowError(runtimeError);
                }
                // Writes the final values to the frame once more, whether or not evaluation threw,
                // just before the frame is popped.
                object[] locals = ((Microsoft.JScript.StackFrame)((Microsoft.JScript.INeedEngine)this).GetEngine().ScriptObjectStackTop()).localVars;
                locals[0] = __far;
                locals[1] = __args;
                locals[2] = wasFile;
                locals[3] = source;
                locals[4] = stream;
                locals[5] = readError;
                locals[6] = runtimeError;
                locals[7] = returnValue;
            } finally {
                ((Microsoft.JScript.INeedEngine)this).GetEngine().PopScriptObject();
            }
        }
        private void ShowError(System.Exception __err) {
            string[] lines;
            object index, message;
            Microsoft.JScript.LateBinding createObject = new Microsoft.JScript.LateBinding("CreateObject");
            Microsoft.JScript.LateBinding header = new Microsoft.JScript.LateBinding("Header");
            Microsoft.JScript.LateBinding leftAligned = new Microsoft.JScript.LateBinding("LeftAligned");
            Microsoft.JScript.LateBinding body = new Microsoft.JScript.LateBinding("Body");
            Microsoft.JScript.LateBinding bodyAdd = new Microsoft.JScript.LateBinding("Add");
            Microsoft.JScript.LateBinding buttons = new Microsoft.JScript.LateBinding("Buttons");
            Microsoft.JScript.LateBinding buttonsAdd = new Microsoft.JScript.LateBinding("Add");
            Microsoft.JScript.LateBinding show = new Microsoft.JScript.LateBinding("Show");
            // Splits the exception text into rows on line breaks, CRLF or LF; for example, "A\r\nB"
            // gives two rows added to the body in order.
            lines = new System.Text.RegularExpressions.Regex("\r?\n").Split(__err.ToString());
            // All members are late-bound by name, so a host object without CreateObject, Header,
            // Body, Buttons or Show fails only at run time.
            createObject.obj = Microsoft.JScript.Convert.ToObject(Far, ((Microsoft.JScript.INeedEngine)this).GetEngine());
            message = createObject.Call(new object[]{"Message"}, false, false, ((Microsoft.JScript.INeedEngine)this).GetEngine());
            header.obj = Microsoft.JScript.Convert.ToObject(message, ((Microsoft.JScript.INeedEngine)this).GetEngine());
            header.SetValue("Error!");
            leftAligned.obj = Microsoft.JScript.Convert.ToObject(message, ((Microsoft.JScript.INeedEngine)this).GetEngine());
            leftAligned.SetValue(true);
            // A for-in over an array yields its indexes, not its elements, so each index is
            // coerced to int to look up the row.
            System.Collections.IEnumerator indexes = Microsoft.JScript.ForIn.JScriptGetEnumerator(Microsoft.JScript.Convert.ToForInObject(lines, ((Microsoft.JScript.INeedEngine)this).GetEngine()));
            while (indexes.MoveNext()) {
                index = indexes.Current;
                body.obj = Microsoft.JScript.Convert.ToObject(message, ((Microsoft.JScript.INeedEngine)this).GetEngine());
                bodyAdd.obj = Microsoft.JScript.Convert.ToObject(body.GetNonMissingValue(), ((Microsoft.JScript.INeedEngine)this).GetEngine());
                bodyAdd.Call(new object[]{lines[(int)Microsoft.JScript.Convert.Coerce2(index, System.TypeCode.Int32, false)]}, false, false, ((Microsoft.JScript.INeedEngine)this).GetEngine());
            }
            buttons.obj = Microsoft.JScript.Convert.ToObject(message, ((Microsoft.JScript.INeedEngine)this).GetEngine());
            buttonsAdd.obj = Microsoft.JScript.Convert.ToObject(buttons.GetNonMissingValue(), ((Microsoft.JScript.INeedEngine)this).GetEngine());
            buttonsAdd.Call(new object[]{"Ob"}, false, false, ((Microsoft.JScript.INeedEngine)this).GetEngine());
            show.obj = Microsoft.JScript.Convert.ToObject(message, ((Microsoft.JScript.INeedEngine)this).GetEngine());
            show.Call(new object[0], false, false, ((Microsoft.JScript.INeedEngine)this).GetEngine());
        }
        /// <summary>
        /// The engine is created once per instance and reused; SetEngine can supply a different one
        /// before the first call.
        /// </summary>
        Microsoft.JScript.Vsa.VsaEngine Microsoft.JScript.INeedEngine.GetEngine() {
            if (engine == null) {
                engine = Microsoft.JScript.Vsa.VsaEngine.CreateEngineWithType(typeof(ScriptRunner).TypeHandle);
                new ScriptGlobalScope(engine.GetMainScope()).RegisterImports();
            }
            return engine;
        }
        void Microsoft.JScript.INeedEngine.SetEngine(Microsoft.JScript.Vsa.VsaEngine e) {
            engine = e;
        }
    }
}
