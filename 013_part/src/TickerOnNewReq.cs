/*
 * Handles a ticker's new request by walking its input and output lists, reading each entry as a
 * string array, and returning whether the walk finished. Any exception is turned into a script
 * exception value through a lazily created engine and written to the LogUtil log, and the method
 * then returns false. A separate entry point builds an engine and global scope with fixed assembly
 * references and imports three system namespaces into it.
 */
using System;
using LanviTra;
using Microsoft.JScript;
using System.Runtime.CompilerServices;

[assembly: System.Reflection.AssemblyVersion("1.0.0.0")]

[CompilerGlobalScope()]
public class GlobalScopeImports : GlobalScope
{
	
	/// <summary>
	/// Reuses the given scope's engine, so imports made through this object land in that engine.
	/// </summary>
	public GlobalScopeImports(GlobalScope fscope) : 
			base(fscope, fscope.engine)
	{
	}
	
	public object ImportSystemNamespaces()
	{
		Microsoft.JScript.Import.JScriptImport("System", this.engine);
		Microsoft.JScript.Import.JScriptImport("System.Collections", this.engine);
		Microsoft.JScript.Import.JScriptImport("System.Reflection", this.engine);
		return null;
	}
}

[Serializable()]
public class TickerOnNewReq : LanviTra.ITickerNewRequest, INeedEngine
{
	
	/// <summary>
	/// Not serialized, so after deserialization it stays null until GetEngine creates one or
	/// SetEngine supplies one.
	/// </summary>
	[NonSerialized()]
	private Microsoft.JScript.Vsa.VsaEngine engine;
	static TickerOnNewReq()
	{
	}
	
	public TickerOnNewReq()
	{
		this.InitializeFields();
	}
	
	private void InitializeFields()
	{
	}
	
	public virtual bool OnNewRequest(LanviTra.TickerNewReqStruct oTickerNewReqStruct)
	{
		LanviTra.LogUtil theLogUtil = LogUtil.Instance;
		bool bResult = false;
		try
		{
			for (int i = 0; (i < oTickerNewReqStruct.InputAL.Count); i = (i + 1))
			{
				// An entry with fewer than two elements makes the indexing below throw, which the
				// catch logs before false is returned.
				string[] saData = ((string[])(Microsoft.JScript.Convert.ToNativeArray(oTickerNewReqStruct.InputAL[i], typeof(string).TypeHandle)));
				string sTriggeringAlertName = saData[0];
				string sTriggeringAlertValue = saData[1];
			}
			for (int i = 0; (i < oTickerNewReqStruct.OutputAL.Count); i = (i + 1))
			{
				string[] saData = ((string[])(Microsoft.JScript.Convert.ToNativeArray(oTickerNewReqStruct.OutputAL[i], typeof(string).TypeHandle)));
				string sAlertName = saData[0];
				string sAlertValue = saData[1];
			}
			// Reached only when every entry of both lists converted and indexed without error.
			bResult = true;
		}
		catch (System.Exception exc)
		{
			object jsexc = Microsoft.JScript.Try.JScriptExceptionValue(exc, ((INeedEngine)(this)).GetEngine());
			theLogUtil.LogOutput(1, 5, Microsoft.JScript.Convert.ToString(jsexc, true));
		}
		return bResult;
	}
	
	Microsoft.JScript.Vsa.VsaEngine Microsoft.JScript.INeedEngine.GetEngine()
	{
		// Created on first use so the catch block has an engine to build its exception value.
		if ((this.engine == null))
		{
			this.engine = Microsoft.JScript.Vsa.VsaEngine.CreateEngine();
		}
		return this.engine;
	}
	
	void Microsoft.JScript.INeedEngine.SetEngine(Microsoft.JScript.Vsa.VsaEngine engine)
	{
		this.engine = engine;
	}
}

public class EngineLauncher
{
	
	public static void Main(string[] argv)
	{
		Microsoft.JScript.GlobalScope ___gs = Microsoft.JScript.Vsa.VsaEngine.CreateEngineAndGetGlobalScope(true, new string[] {
                    "LanviTra, Version=2.0.1.0, Culture=neutral, PublicKeyToken=85f024f73da0c814",
                    "CTSHost, Version=2.0.1.0, Culture=neutral, PublicKeyToken=85f024f73da0c814",
                    "CyleRia, Version=2.0.1.0, Culture=neutral, PublicKeyToken=85f024f73da0c814",
                    "System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089",
                    "mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"});
		GlobalScopeImports ___gso = new GlobalScopeImports(___gs);
		// Pushed before the imports run so they apply to this scope, then popped afterwards.
		___gs.engine.PushScriptObject(___gso);
		___gso.ImportSystemNamespaces();
		___gs.engine.PopScriptObject();
	}
}
