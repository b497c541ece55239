/// <summary>
/// Builds a global scope for script code with common .NET namespaces and the js4far package already
/// imported. RegisterImports pushes this scope onto the engine's script-object stack so that each
/// import lands in it, then pops it again.
/// </summary>
[System.Runtime.CompilerServices.CompilerGlobalScopeAttribute]
public class ScriptGlobalScope : Microsoft.JScript.GlobalScope {
    public ScriptGlobalScope(Microsoft.JScript.GlobalScope e) : base(e, e.engine) {
    }
    public object RegisterImports() {
        // Imports register into whatever scope is on top of the stack, so this push must come
        // before them and the pop below must match it.
        engine.PushScriptObject(this);
        Microsoft.JScript.Import.JScriptImport("System", engine);
        Microsoft.JScript.Import.JScriptImport("Microsoft.Vsa", engine);
        Microsoft.JScript.Import.JScriptImport("Microsoft.JScript", engine);
        Microsoft.JScript.Import.JScriptImport("System.Reflection", engine);
        Microsoft.JScript.Import.JScriptImport("System.Text.RegularExpressions", engine);
        Microsoft.JScript.Import.JScriptImport("System.Windows.Forms", engine);
        Microsoft.JScript.Import.JScriptImport("Microsoft.VisualBasic", engine);
        Microsoft.JScript.Import.JScriptImport("System.IO", engine);
        Microsoft.JScript.Import.JScriptImport("System.ComponentModel", engine);
        Microsoft.JScript.Import.JScriptImport("System.Drawing", engine);
        Microsoft.JScript.Package.JScriptPackage("js4far", engine);
        engine.PopScriptObject();
        return null;
    }
}
