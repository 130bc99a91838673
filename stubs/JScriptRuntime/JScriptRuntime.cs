// Stand-in for the members of the JScript .NET run time (Microsoft.JScript, Microsoft.JScript.Vsa)
// that the routines compiled from JScript call; Mono has no such assembly. Script-engine set-up is
// bookkeeping only; conversions, late binding and exceptions do the work through reflection.
// ActiveXObject creates the class, from an assembly loaded or lying beside this one, whose
// ProgId attribute names the requested program, since there is no COM here.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using Microsoft.JScript.Vsa;

namespace Microsoft.JScript
{
    /// <summary>
    /// Imitates the JScript .NET run-time types that compiled script code calls: the engine keeps a
    /// stack of scope objects that callers push and pop themselves, Import records names without
    /// importing anything, and LateBinding resolves its member through reflection on each use,
    /// ignoring case.
    /// </summary>
    public interface INeedEngine
    {
        VsaEngine GetEngine();
        void SetEngine(VsaEngine engine);
    }

    public class ScriptObject
    {
    }

    public class GlobalScope : ScriptObject
    {
        public VsaEngine engine;
        public GlobalScope(GlobalScope parent, VsaEngine engine) { this.engine = engine; }
    }

    public static class Import
    {
        public static void JScriptImport(string name, VsaEngine engine) { engine.Imports.Add(name); }
    }

    public static class Convert
    {
        public static string ToString(object value, bool explicitOK)
        {
            if (value == null) return "undefined";
            if (value is bool) return (bool)value ? "true" : "false";
            return System.Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
        }

        public static object ToObject(object value, VsaEngine engine) { return value; }

        public static Array ToNativeArray(object value, RuntimeTypeHandle elementType)
        {
            Type oType = Type.GetTypeFromHandle(elementType);
            object[] items = value is IEnumerable && !(value is string) ? ((IEnumerable)value).Cast<object>().ToArray() : new[] { value };
            Array result = Array.CreateInstance(oType, items.Length);
            for (int i = 0; i < items.Length; i++)
                result.SetValue(oType == typeof(string) ? ToString(items[i], true) : System.Convert.ChangeType(items[i], oType), i);
            return result;
        }
    }

    public static class Try
    {
        /// <summary>The script sees a thrown CLR exception as an object with a Message.</summary>
        public static object JScriptExceptionValue(object e, VsaEngine engine) { return e; }
    }

    public static class Throw
    {
        public static Exception JScriptThrow(object value)
        {
            return value as Exception ?? new Exception(Convert.ToString(value, true));
        }
    }

    /// <summary>A member of obj looked up by name when the script runs.</summary>
    public class LateBinding
    {
        private const BindingFlags Flags = BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase;
        private readonly string name;
        public object obj;

        public LateBinding(string name) { this.name = name; }

        public object GetNonMissingValue()
        {
            return obj.GetType().InvokeMember(name, Flags | BindingFlags.GetProperty | BindingFlags.GetField, null, obj, null);
        }

        /// <summary>
        /// construct and brackets are ignored here, so a call marked as a construction still
        /// invokes a method by name, unlike JScript's late binding, which creates an object in that
        /// case.
        /// </summary>
        public object Call(object[] arguments, bool construct, bool brackets, VsaEngine engine)
        {
            return obj.GetType().InvokeMember(name, Flags | BindingFlags.InvokeMethod | BindingFlags.OptionalParamBinding, null, obj, arguments);
        }
    }

    public class ActiveXObjectConstructor
    {
        public object CreateInstance(params object[] args)
        {
            string progId = Convert.ToString(args[0], true);
            string dir = Path.GetDirectoryName(typeof(ActiveXObjectConstructor).Assembly.Location);
            foreach (string file in Directory.GetFiles(dir, "*.dll"))
            {
                try { Assembly.LoadFrom(file); } catch (BadImageFormatException) { }
            }
            foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                Type[] types;
                try { types = assembly.GetTypes(); } catch (ReflectionTypeLoadException ex) { types = ex.Types.Where(t => t != null).ToArray(); }
                foreach (Type type in types)
                {
                    var attr = (ProgIdAttribute)Attribute.GetCustomAttribute(type, typeof(ProgIdAttribute));
                    if (attr != null && string.Equals(attr.Value, progId, StringComparison.OrdinalIgnoreCase)) return Activator.CreateInstance(type);
                }
            }
            throw new Exception("Automation server can't create object: " + progId);
        }
    }

    public static class GlobalObject
    {
        public static readonly ActiveXObjectConstructor ActiveXObject = new ActiveXObjectConstructor();
    }
}

namespace Microsoft.JScript.Vsa
{
    public class VsaEngine
    {
        private readonly Stack<ScriptObject> scopes = new Stack<ScriptObject>();
        internal readonly List<string> Imports = new List<string>();

        public static VsaEngine CreateEngine() { return new VsaEngine(); }

        /// <summary>
        /// fast and assemblyNames are ignored in this stub, so none of the named assemblies are
        /// loaded as references.
        /// </summary>
        public static GlobalScope CreateEngineAndGetGlobalScope(bool fast, string[] assemblyNames)
        {
            VsaEngine engine = new VsaEngine();
            return new GlobalScope(null, engine);
        }

        public void PushScriptObject(ScriptObject obj) { scopes.Push(obj); }
        public ScriptObject PopScriptObject() { return scopes.Pop(); }
    }
}

namespace Microsoft.JScript
{
    /// <summary>
    /// The JScript .NET compiler's provider. There is no JScript compiler on this platform: every
    /// compilation ends with one error that says so, and no assembly is written.
    /// </summary>
    public class JScriptCodeProvider : System.CodeDom.Compiler.CodeDomProvider
    {
        public override string FileExtension { get { return "js"; } }

        /// <summary>
        /// This stub gives null here, unlike JScript .NET's provider, which returns a code
        /// generator.
        /// </summary>
        [Obsolete]
        public override System.CodeDom.Compiler.ICodeGenerator CreateGenerator() { return null; }

        [Obsolete]
        public override System.CodeDom.Compiler.ICodeCompiler CreateCompiler() { return new Compiler(); }

        private class Compiler : System.CodeDom.Compiler.ICodeCompiler
        {
            private static System.CodeDom.Compiler.CompilerResults Unavailable(System.CodeDom.Compiler.CompilerParameters options)
            {
                var results = new System.CodeDom.Compiler.CompilerResults(options.TempFiles);
                results.Errors.Add(new System.CodeDom.Compiler.CompilerError(string.Empty, 0, 0, "JS0000", "The JScript .NET compiler is not available on this platform; " + options.OutputAssembly + " was not built"));
                results.NativeCompilerReturnValue = 1;
                return results;
            }
            public System.CodeDom.Compiler.CompilerResults CompileAssemblyFromDom(System.CodeDom.Compiler.CompilerParameters options, System.CodeDom.CodeCompileUnit compilationUnit) { return Unavailable(options); }
            public System.CodeDom.Compiler.CompilerResults CompileAssemblyFromDomBatch(System.CodeDom.Compiler.CompilerParameters options, System.CodeDom.CodeCompileUnit[] compilationUnits) { return Unavailable(options); }
            public System.CodeDom.Compiler.CompilerResults CompileAssemblyFromFile(System.CodeDom.Compiler.CompilerParameters options, string fileName) { return Unavailable(options); }
            public System.CodeDom.Compiler.CompilerResults CompileAssemblyFromFileBatch(System.CodeDom.Compiler.CompilerParameters options, string[] fileNames) { return Unavailable(options); }
            public System.CodeDom.Compiler.CompilerResults CompileAssemblyFromSource(System.CodeDom.Compiler.CompilerParameters options, string source) { return Unavailable(options); }
            public System.CodeDom.Compiler.CompilerResults CompileAssemblyFromSourceBatch(System.CodeDom.Compiler.CompilerParameters options, string[] sources) { return Unavailable(options); }
        }
    }
}
