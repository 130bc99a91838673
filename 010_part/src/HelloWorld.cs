/*
 * Logs each input argument of a routine call as a string, then appends the outputs "Hello" and
 * "World" and reports success. Any exception is turned into a JScript error value through the
 * script engine. Its Message property is added to the output errors and logged, and the routine
 * returns false. The engine is created on first use unless one was supplied through SetEngine.
 */
using System;
using LanviTra;
using CTSHost;
using Microsoft.JScript;
using Microsoft.JScript.Vsa;

[Serializable]
public class HelloWorld : INeedEngine, IBasicRoutineRun1
{
    /// <summary>
    /// Not serialized, so a deserialized instance starts with a null engine and GetEngine creates a
    /// fresh one.
    /// </summary>
    [NonSerialized]
    private VsaEngine engine;

    public virtual bool RunRoutine(ServerContextAccessor oServerContextAccessor, SessionContextAccessor oSessionContextAccessor, CallParamsAccessor oCallParamsAccessor)
    {
        LogUtil logUtilInstance = LogUtil.Instance;
        bool bRetVal = false;
        LateBinding messageBinding = new LateBinding("Message");
        try
        {
            for (int i = 0; i < oCallParamsAccessor.InputArgs.Count; i = checked(i + 1))
            {
                string s = Microsoft.JScript.Convert.ToString(oCallParamsAccessor.InputArgs[i], true);
                logUtilInstance.LogOutput(1, 5, "Input Arg " + i + " = " + s);
            }
            oCallParamsAccessor.OutputArgs.Add("Hello");
            oCallParamsAccessor.OutputArgs.Add("World");
            // Reached only after both outputs are added; any exception leaves the result false.
            bRetVal = true;
        }
        catch (Exception oException)
        {
            VsaEngine scriptEngine = ((INeedEngine)this).GetEngine();
            object oJSException = Try.JScriptExceptionValue(oException, scriptEngine);
            messageBinding.obj = Microsoft.JScript.Convert.ToObject(oJSException, scriptEngine);
            oCallParamsAccessor.OutputErrors.Add(messageBinding.GetNonMissingValue());
            messageBinding.obj = Microsoft.JScript.Convert.ToObject(oJSException, scriptEngine);
            logUtilInstance.LogOutput(1, 5, Microsoft.JScript.Convert.ToString(messageBinding.GetNonMissingValue(), true));
        }
        return bRetVal;
    }

    VsaEngine INeedEngine.GetEngine()
    {
        if ((object)engine == null)
        {
            engine = VsaEngine.CreateEngine();
        }
        return engine;
    }

    void INeedEngine.SetEngine(VsaEngine engine)
    {
        this.engine = engine;
    }
}
