/*
 * Defines a global scope that shares its parent's engine. When ImportNamespaces is called, it
 * registers the System, System.Collections and System.Reflection namespaces with that engine and
 * returns null.
 */
using System.Runtime.CompilerServices;
using Microsoft.JScript;

[CompilerGlobalScope]
public class ImportScope : Microsoft.JScript.GlobalScope {
		public ImportScope(Microsoft.JScript.GlobalScope parent) : base(parent, parent.engine) {
		}
		
		public object ImportNamespaces()
		{
			Microsoft.JScript.Import.JScriptImport("System",engine);
			Microsoft.JScript.Import.JScriptImport("System.Collections",engine);
			Microsoft.JScript.Import.JScriptImport("System.Reflection",engine);
			return null;
		}
	}
