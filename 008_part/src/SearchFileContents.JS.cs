/*
 * Runs a host routine that asks the server context to search a directory's files for a term and
 * returns the matches as one XML string shaped like <l><f>name</f>...</l>. RunRoutine reads two
 * input arguments, builds that XML and adds it as an output argument, or adds an error message
 * instead. It returns true only when the XML was added. The script engine used to read exception
 * messages is created on first request unless one was set earlier. Launcher builds a global scope
 * over the listed assemblies and imports three namespaces into it.
 */
using System;

/*TYPE ImportsScope*/
[System.Runtime.CompilerServices.CompilerGlobalScope]
public class ImportsScope : Microsoft.JScript.GlobalScope {
public ImportsScope(Microsoft.JScript.GlobalScope parent)
          : base(parent, parent.engine) {
}
/// <summary>
/// Main pushes this scope onto the engine before calling this and pops it afterwards, so the
/// imports go into this scope.
/// </summary>
public Object ImportNamespaces() {
    Microsoft.JScript.Import.JScriptImport("System", this.engine);
    Microsoft.JScript.Import.JScriptImport("System.Collections", this.engine);
    Microsoft.JScript.Import.JScriptImport("System.Reflection", this.engine);

    return null;
}
}

/*TYPE SearchFileContents*/
[Serializable]
public class SearchFileContents : Microsoft.JScript.INeedEngine, CTSHost.IBasicRoutineRun1 {
[NonSerialized]
private Microsoft.JScript.Vsa.VsaEngine engine;
static SearchFileContents() {
}
private void function() {
}
public virtual bool RunRoutine(CTSHost.ServerContextAccessor oServerContextAccessor, CTSHost.SessionContextAccessor oSessionContextAccessor, CTSHost.CallParamsAccessor oCallParamsAccessor) {
    LanviTra.LogUtil loCTSLog;
    bool blnQuitLoop;
    bool result;

    loCTSLog = LanviTra.LogUtil.Instance;
    blnQuitLoop = false;
    try
    {
        // With fewer than two arguments only an error is added and the result stays false;
        // arguments past the second are ignored.
        if (oCallParamsAccessor.InputArgs.Count < 2)
        {
            oCallParamsAccessor.OutputErrors.Add("The directory name and search term are required");
        }
        else
        {
            string filePath = Microsoft.JScript.Convert.ToString(oCallParamsAccessor.InputArgs[0], true);
            string searchTerm = Microsoft.JScript.Convert.ToString(oCallParamsAccessor.InputArgs[1], true);

            System.Collections.ArrayList matchingFiles = new System.Collections.ArrayList();

            // The new list is discarded and replaced by the server's result, so each of its
            // entries becomes one f element below.
            matchingFiles = oServerContextAccessor.SearchFileContents(filePath, searchTerm);

            System.Xml.XmlDocument xmlMatchingFiles = new System.Xml.XmlDocument();
            xmlMatchingFiles.LoadXml("<l />");
            for (int fileIndex = 0; (fileIndex < matchingFiles.Count); fileIndex = (fileIndex + 1))
            {
                System.Xml.XmlNode xmlFileNode = xmlMatchingFiles.CreateElement("f");
                // InnerText escapes markup, so a match named a<b is written as a&lt;b and cannot
                // break the XML.
                xmlFileNode.InnerText = Microsoft.JScript.Convert.ToString(matchingFiles[fileIndex], true);
                xmlMatchingFiles.SelectSingleNode("//l").AppendChild(xmlFileNode);
            }

            oCallParamsAccessor.OutputArgs.Add(xmlMatchingFiles.OuterXml);

            // This is reached only after the XML output has been added, so true signals a
            // completed search.
            blnQuitLoop = true;
        }
    }
    catch (Exception catch0_e)
    {
        Object tmpLateBindingVariable;
        
        // The caught exception is turned into a script value so its Message property can be read
        // by late binding; the value's plain string form goes to the log.
        tmpLateBindingVariable = Microsoft.JScript.Try.JScriptExceptionValue(catch0_e, ((Microsoft.JScript.INeedEngine)this).GetEngine());
        Microsoft.JScript.LateBinding tmpLateBinding78 = new Microsoft.JScript.LateBinding("Message");
        tmpLateBinding78.obj = Microsoft.JScript.Convert.ToObject(tmpLateBindingVariable, ((Microsoft.JScript.INeedEngine)this).GetEngine());
        oCallParamsAccessor.OutputErrors.Add(tmpLateBinding78.GetNonMissingValue());
        loCTSLog.LogOutput(1, 5, Microsoft.JScript.Convert.ToString(tmpLateBindingVariable, true));
    }

    result = blnQuitLoop;

    return result;
}
public SearchFileContents() {
    this.function();
}
Microsoft.JScript.Vsa.VsaEngine Microsoft.JScript.INeedEngine.GetEngine() {
    // The engine field is not serialized, so after deserialization it is null and a new engine is
    // created here.
    if (this.engine == null) {
        this.engine = Microsoft.JScript.Vsa.VsaEngine.CreateEngine();
    }

    return this.engine;
}
void Microsoft.JScript.INeedEngine.SetEngine(Microsoft.JScript.Vsa.VsaEngine engine) {
    this.engine = engine;
}
}

public class Launcher {
public static void Main(String[] argv) {
    Microsoft.JScript.GlobalScope globalScope;
    globalScope = Microsoft.JScript.Vsa.VsaEngine.CreateEngineAndGetGlobalScope(true, new String[]{
"LanviTra, Version=2.0.1.0, Culture=neutral, PublicKeyToken=85f024f73da0c814", 
"CTSHost, Version=2.0.1.0, Culture=neutral, PublicKeyToken=85f024f73da0c814", 
"CyleRia, Version=2.0.1.0, Culture=neutral, PublicKeyToken=85f024f73da0c814", 
"System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", 
"System.Xml, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", 
"mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"});

    ImportsScope globals = new ImportsScope(globalScope);
    globalScope.engine.PushScriptObject(globals);
    globals.ImportNamespaces();
    globalScope.engine.PopScriptObject();
}
}
