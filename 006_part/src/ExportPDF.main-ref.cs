/*
 * Creates a script engine's global scope with the listed assembly references. It then imports
 * namespaces through an ImportScope that is pushed as the engine's current script object only for
 * the duration of the import.
 */
using Microsoft.JScript;
using Microsoft.JScript.Vsa;

public class ScriptLauncher {
	public static void Main(string[] args) {
		GlobalScope engine = VsaEngine.CreateEngineAndGetGlobalScope(true, new string[] {"LanviTra, Version=2.0.1.0, Culture=neutral, PublicKeyToken=85f024f73da0c814", "CTSHost, Version=2.0.1.0, Culture=neutral, PublicKeyToken=85f024f73da0c814", "CyleRia, Version=2.0.1.0, Culture=neutral, PublicKeyToken=85f024f73da0c814", "System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", "mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"});
		ImportScope scope = new ImportScope(engine);
		engine.engine.PushScriptObject(scope);
		scope.ImportNamespaces();
		engine.engine.PopScriptObject();
	}
}
