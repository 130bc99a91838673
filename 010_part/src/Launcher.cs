/*
 * Entry point that creates a JScript engine with fixed assembly references, pushes an ImportScope
 * over its global scope, imports namespaces through it, then pops it.
 */
using Microsoft.JScript;
using Microsoft.JScript.Vsa;

public class Launcher
{
    public static void Main(string[] args)
    {
        GlobalScope applicationGlobalObject = VsaEngine.CreateEngineAndGetGlobalScope(true,
            new string[] { "LanviTra, Version=1.0.0.1, Culture=neutral, PublicKeyToken=85f024f73da0c814", "CTSHost, Version=1.0.0.1, Culture=neutral, PublicKeyToken=85f024f73da0c814",
                           "System, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089",
                           "mscorlib, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089" });
        ImportScope globalObject = new ImportScope(applicationGlobalObject);
        // Pushing first makes the new scope the engine's current script object while the imports
        // run; the later pop restores the previous one.
        applicationGlobalObject.engine.PushScriptObject(globalObject);
        globalObject.ImportNamespaces();

        //Remove reference to global scope.
        applicationGlobalObject.engine.PopScriptObject();
    }
}
