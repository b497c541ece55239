// Stand-in for .NET Framework's Microsoft.JScript assembly, which Mono lacks and no registry serves.
// It holds only the members that js4far calls; the evaluation itself is handed to the Jint package.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using Jint;
using Jint.Native;
using Jint.Native.Object;
using Jint.Runtime.Interop;
using Microsoft.JScript.Vsa;

namespace Microsoft.JScript.Vsa {
    public class VsaEngine {
        internal readonly Engine Script = new Engine();
        private readonly Stack<ScriptObject> scopes = new Stack<ScriptObject>();
        private GlobalScope mainScope;

        public static VsaEngine CreateEngineWithType(RuntimeTypeHandle type) {
            VsaEngine engine = new VsaEngine();
            engine.mainScope = new GlobalScope(null, engine);
            engine.scopes.Push(engine.mainScope);
            return engine;
        }
        public GlobalScope GetMainScope() { return mainScope; }
        public void PushScriptObject(ScriptObject scope) { scopes.Push(scope); }
        public ScriptObject PopScriptObject() { return scopes.Pop(); }
        public ScriptObject ScriptObjectStackTop() { return scopes.Peek(); }

        /// <summary>Gives target a property for each public top-level type of the namespace that
        /// it does not already have, so that the script's own globals keep their meaning.</summary>
        internal void Define(ObjectInstance target, string ns) {
            foreach (Type type in AppDomain.CurrentDomain.GetAssemblies().SelectMany(Exported)) {
                if (type.Namespace == ns && !type.IsNested && !target.HasProperty(type.Name)) {
                    target.Set(type.Name, TypeReference.CreateTypeReference(Script, type));
                }
            }
        }
        private static IEnumerable<Type> Exported(Assembly assembly) {
            try { return assembly.GetExportedTypes(); } catch (NotSupportedException) { return Type.EmptyTypes; }
        }
    }
}

namespace Microsoft.JScript {
    public interface INeedEngine {
        VsaEngine GetEngine();
        void SetEngine(VsaEngine engine);
    }
    public enum JSFunctionAttributeEnum { HasStackFrame }
    public class JSFunctionAttribute : Attribute {
        public JSFunctionAttribute(JSFunctionAttributeEnum attributes) { }
    }

    public abstract class ScriptObject {
        public VsaEngine engine;
    }
    public class GlobalScope : ScriptObject {
        public GlobalScope(GlobalScope parent, VsaEngine engine) { this.engine = engine; }
    }
    public class JSLocalField {
        internal readonly string Name;
        internal readonly int Slot;
        public JSLocalField(string name, RuntimeTypeHandle type, int slotNumber) { Name = name; Slot = slotNumber; }
    }
    public class StackFrame : ScriptObject {
        public object[] localVars;
        private object thisObject;
        private JSLocalField[] fields;

        public static void PushStackFrameForMethod(object thisObj, JSLocalField[] fields, VsaEngine engine) {
            engine.PushScriptObject(new StackFrame { engine = engine, thisObject = thisObj, fields = fields,
                localVars = new object[fields.Max(f => f.Slot) + 1] });
        }

        private static readonly Regex Identifier = new Regex(@"^[A-Za-z_$][\w$]*$");

        /// <summary>Runs source with this frame's identifier locals and its this-object's public
        /// fields visible, then copies the locals back into their slots.</summary>
        internal object Evaluate(string source) {
            Engine script = engine.Script;
            JSLocalField[] visible = fields.Where(f => Identifier.IsMatch(f.Name)).ToArray();
            foreach (FieldInfo field in thisObject.GetType().GetFields()) {
                script.SetValue(field.Name, field.GetValue(thisObject));
            }
            foreach (JSLocalField local in visible) {
                script.SetValue(local.Name, localVars[local.Slot]);
            }
            JsValue result = script.Evaluate(source);
            foreach (JSLocalField local in visible) {
                localVars[local.Slot] = script.GetValue(local.Name).ToObject();
            }
            return result.ToObject();
        }
    }

    public class Eval {
        public static object JScriptEvaluate(object source, VsaEngine engine) {
            return ((StackFrame)engine.ScriptObjectStackTop()).Evaluate(Convert.ToString(source, true));
        }
    }
    public class Import {
        public static void JScriptImport(string name, VsaEngine engine) {
#pragma warning disable 618
            Assembly.LoadWithPartialName(name);
#pragma warning restore 618
            engine.Define(engine.Script.Global, name);
        }
    }
    public class Package {
        public static void JScriptPackage(string name, VsaEngine engine) {
            ObjectInstance package = new JsObject(engine.Script);
            engine.Define(package, name);
            engine.Script.SetValue(name, package);
        }
    }
    public class Try {
        public static object JScriptExceptionValue(object e, VsaEngine engine) { return e; }
    }

    public class Convert {
        public static bool ToBoolean(object value, bool explicitConversion) {
            if (value == null || value is DBNull) return false;
            if (value is bool) return (bool)value;
            if (value is string) return ((string)value).Length != 0;
            if (IsNumber(value)) {
                double number = System.Convert.ToDouble(value, CultureInfo.InvariantCulture);
                return number != 0 && !double.IsNaN(number);
            }
            return true;
        }
        public static string ToString(object value, bool explicitOK) {
            if (value == null) return "null";
            if (value is bool) return (bool)value ? "true" : "false";
            if (value is double) return ((double)value).ToString("R", CultureInfo.InvariantCulture);
            return System.Convert.ToString(value, CultureInfo.InvariantCulture);
        }
        public static object ToObject(object value, VsaEngine engine) {
            if (value == null) throw new InvalidCastException("Object required");
            return value;
        }
        public static object ToForInObject(object value, VsaEngine engine) { return value; }
        public static object Coerce2(object value, TypeCode target, bool truncationPermitted) {
            return System.Convert.ChangeType(value, target, CultureInfo.InvariantCulture);
        }
        private static bool IsNumber(object value) {
            TypeCode code = System.Convert.GetTypeCode(value);
            return code >= TypeCode.SByte && code <= TypeCode.Decimal;
        }
    }
    public class ForIn {
        /// <summary>An array gives its indexes, in order; another collection its elements.</summary>
        public static IEnumerator JScriptGetEnumerator(object obj) {
            if (obj is Array) return Enumerable.Range(0, ((Array)obj).Length).GetEnumerator();
            if (obj is IEnumerable) return ((IEnumerable)obj).GetEnumerator();
            return Enumerable.Empty<object>().GetEnumerator();
        }
    }

    /// <summary>The member named at construction on obj, found by reflection at each use.</summary>
    public class LateBinding {
        public object obj;
        private readonly string name;

        public LateBinding(string name) { this.name = name; }
        /// <summary>
        /// construct and brackets are ignored, so a new expression still invokes a method by name
        /// instead of constructing an object as JScript does.
        /// </summary>
        public object Call(object[] arguments, bool construct, bool brackets, VsaEngine engine) {
            return Invoke(BindingFlags.InvokeMethod, arguments);
        }
        public void SetValue(object value) {
            Invoke(BindingFlags.SetField | BindingFlags.SetProperty, new[] { value });
        }
        public object GetNonMissingValue() {
            return Invoke(BindingFlags.GetField | BindingFlags.GetProperty, new object[0]);
        }
        private object Invoke(BindingFlags flags, object[] arguments) {
            return obj.GetType().InvokeMember(name, flags | BindingFlags.Public | BindingFlags.Instance, null, obj, arguments, CultureInfo.InvariantCulture);
        }
    }
}
