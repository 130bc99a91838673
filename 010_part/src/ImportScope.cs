/*
 * A JScript global scope layered over a parent scope and sharing its engine, used to add the
 * System.Collections and System.Reflection namespaces.
 */
using System.Runtime.CompilerServices;
using Microsoft.JScript;

[CompilerGlobalScope]
public class ImportScope : GlobalScope
{
    public ImportScope(GlobalScope parent)
        : base(parent, parent.engine)
    {
    }

    public object ImportNamespaces()
    {
        //Add import statements to the script.
        Import.JScriptImport("System.Collections", engine);
        Import.JScriptImport("System.Reflection", engine);
        return null;
    }
}
