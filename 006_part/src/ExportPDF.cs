/*
 * Converts a word-processing, spreadsheet or presentation file, named by the first input argument,
 * into a PDF through late-bound COM automation, and returns the PDF to the caller as Base64 text.
 * RunRoutine picks an unused output name beside the source and chooses the automation server by
 * file extension. It opens the source, exports it, then closes the document and quits the server
 * in a finally block. Success is judged only by whether the PDF file exists afterwards; its name
 * and content are appended to OutputArgs and the file is deleted. Every late-bound call shares the
 * lazily created script engine.
 */
using System;
using System.Collections;
using System.IO;
using System.Reflection;
using Microsoft.JScript;
using Microsoft.JScript.Vsa;
using CTSHost;
using LanviTra;
using JSConvert = Microsoft.JScript.Convert;

[Serializable()]
public class ExportPDF : INeedEngine, CTSHost.IBasicRoutineRun1
{
	/// <summary>
	/// Returns true only when a PDF was produced and placed in OutputArgs. Every other path returns
	/// false, and only errors that reach the outer catch add a message to OutputErrors.
	/// </summary>
	public virtual bool RunRoutine(CTSHost.ServerContextAccessor oServerContextAccessor, CTSHost.SessionContextAccessor oSessionContextAccessor, CTSHost.CallParamsAccessor oCallParamsAccessor )
	{bool result = true;
		
		LogUtil oLogger = LogUtil.Instance;
		bool functionSucceeded = false;
		try{
			// suffix starts at 1, so the first alternative name tried is the base name followed by
			// 2.
			int suffix = 1;
			String inputFile = JSConvert.ToString(oCallParamsAccessor.InputArgs[0], true);
			if (!File.Exists(inputFile))
			{
				throw Throw.JScriptThrow("Specified file path does not exist");
			}
			// The trailing separator lets output paths be built by plain concatenation.
			String inputFilePath = Path.GetDirectoryName(inputFile) + System.Convert.ToString(Path.DirectorySeparatorChar);
			String inputFileName = Path.GetFileNameWithoutExtension(inputFile);
			String outputFileName = inputFileName + ".pdf";
			String outputFile = inputFilePath + outputFileName;
			// Example: for C:\in\report.docx when report.pdf already exists, the loop tries
			// report2.pdf, then report3.pdf, and stops at the first name not on disk. Checked
			// arithmetic throws on overflow instead of wrapping.
			if(File.Exists(outputFile))
			{
				Boolean loop = true;
				while(loop == true)
				{
					suffix = checked(suffix + 1);
					outputFileName = inputFileName + System.Convert.ToString(suffix) + ".pdf";
					outputFile = inputFilePath + outputFileName;
					if(!File.Exists(outputFile))
					{
						loop = false;
						break;
					}
				}				
			}
			// Extensions are compared after lower-casing, so .DOCX also matches. A file matching
			// none of the three branches produces no PDF, and the routine returns false without
			// adding an error.
			if((inputFile.ToLower().EndsWith(".doc")) || (inputFile.ToLower().EndsWith(".docx")) || (inputFile.ToLower().EndsWith(".dot")))
			{
				// DBNull.Value marks the automation objects as not yet created.
				object objWordApp = DBNull.Value, objWordDoc = DBNull.Value;
				int wdFormatPDF = 17, wdExportOptimizeForPrint = 0, cNullReference = 0;
				bool quitWordApp = false, closeDoc = false;
				
				try
				{
					objWordApp = GlobalObject.ActiveXObject.CreateInstance(new object[] {"Word.Application"});
					// Each cleanup flag is set right after the object it guards exists, so the
					// finally block closes or quits only what was actually opened.
					quitWordApp = true;
					// LateBinding resolves members by name at run time. Reading Documents from the
					// application yields the collection whose Open member receives the source
					// path.
					LateBinding documents = new LateBinding("Documents");
					documents.obj = JSConvert.ToObject(objWordApp, ((INeedEngine)this).GetEngine());
					LateBinding open = new LateBinding("Open");
					open.obj = JSConvert.ToObject(documents.GetNonMissingValue(), ((INeedEngine)this).GetEngine());
					objWordDoc = open.Call(new object[] {inputFile}, false, false, ((INeedEngine)this).GetEngine());
					closeDoc = true;
					LateBinding export = new LateBinding("ExportAsFixedFormat");
					export.obj = JSConvert.ToObject(objWordDoc, ((INeedEngine)this).GetEngine());
					export.Call(new object[] {outputFile, wdFormatPDF, false, wdExportOptimizeForPrint, cNullReference}, false, false, ((INeedEngine)this).GetEngine());
				}
				catch(Exception wordEx)
				{
					// Conversion errors are turned into a script exception value and not rethrown.
					// Whether the export worked is decided later by the existence of the output
					// file.
					object wordObjExObj = Try.JScriptExceptionValue(wordEx, ((INeedEngine)this).GetEngine());
				}
				finally
				{
					// The document is closed before the application is quit.
					if(closeDoc == true)
					{
						LateBinding close = new LateBinding("Close");
						close.obj = JSConvert.ToObject(objWordDoc, ((INeedEngine)this).GetEngine());
						close.Call(new object[] {false}, false, false, ((INeedEngine)this).GetEngine());
					}
					if(quitWordApp == true)
					{
						LateBinding quit = new LateBinding("Quit");
						quit.obj = JSConvert.ToObject(objWordApp, ((INeedEngine)this).GetEngine());
						quit.Call(new object[] {}, false, false, ((INeedEngine)this).GetEngine());
					}
					objWordDoc = DBNull.Value;
					objWordApp = DBNull.Value;
				}
			}
			else if((inputFile.ToLower().EndsWith(".xls")) || (inputFile.ToLower().EndsWith(".xlsx")) || (inputFile.ToLower().EndsWith(".xlsm")))
			{
				// Type.Missing for the page range and extension class leaves those optional export
				// arguments unspecified.
				int xlQualityType = 0, xlFixedFormatTypePDF = 0;
				bool bIncludeDocProperties = false, bIgnorePrintAreas = true, bOpenAfterPublish = false;
				object oFromPageIndex = Type.Missing, oToPageIndex = Type.Missing, oFixedFormatExtClassPtr = Type.Missing, objExcelApp = DBNull.Value, objWorkbook = DBNull.Value;
				bool quitExcelApp = false, closeWorkbook = false;
				
				try
				{
					objExcelApp = GlobalObject.ActiveXObject.CreateInstance(new object[] {"Excel.Application"});
					quitExcelApp = true;
					LateBinding workbooks = new LateBinding("Workbooks");
					workbooks.obj = JSConvert.ToObject(objExcelApp, ((INeedEngine)this).GetEngine());
					LateBinding open = new LateBinding("Open");
					open.obj = JSConvert.ToObject(workbooks.GetNonMissingValue(), ((INeedEngine)this).GetEngine());
					objWorkbook = open.Call(new object[] {inputFile}, false, false, ((INeedEngine)this).GetEngine());
					closeWorkbook = true;
					LateBinding export = new LateBinding("ExportAsFixedFormat");
					export.obj = JSConvert.ToObject(objWorkbook, ((INeedEngine)this).GetEngine());
					export.Call(new object[] {xlFixedFormatTypePDF, outputFile, xlQualityType, bIncludeDocProperties, bIgnorePrintAreas, oFromPageIndex, oToPageIndex, bOpenAfterPublish, oFixedFormatExtClassPtr}, false, false, ((INeedEngine)this).GetEngine());
				}
				catch(Exception xlEx)
				{
					object xlExObj = Try.JScriptExceptionValue(xlEx, ((INeedEngine)this).GetEngine());
				}
				finally
				{
					if(closeWorkbook == true)
					{
						LateBinding close = new LateBinding("Close");
						close.obj = JSConvert.ToObject(objWorkbook, ((INeedEngine)this).GetEngine());
						close.Call(new object[] {false}, false, false, ((INeedEngine)this).GetEngine());
					}
					if(quitExcelApp == true)
					{
						LateBinding quit = new LateBinding("Quit");
						quit.obj = JSConvert.ToObject(objExcelApp, ((INeedEngine)this).GetEngine());
						quit.Call(new object[] {}, false, false, ((INeedEngine)this).GetEngine());
					}
					objWorkbook = DBNull.Value;
					objExcelApp = DBNull.Value;
				}
			}
			else if((inputFile.ToLower().EndsWith(".ppt")) || (inputFile.ToLower().EndsWith(".pptx")))
			{
				const int SaveAsType_PDF = 32;
				
				bool ReadOnly = true, Untitled = false, WithWindow = false, oIncludeDocProperties = true;
				object ppAppExport = DBNull.Value, ppPresExport = DBNull.Value;
				bool quitPpApp = false, closePresExport = false;
				
				try
				{
					ppAppExport = GlobalObject.ActiveXObject.CreateInstance(new object[] {"PowerPoint.Application"});
					quitPpApp = true;
					LateBinding presentations = new LateBinding("Presentations");
					presentations.obj = JSConvert.ToObject(ppAppExport, ((INeedEngine)this).GetEngine());
					LateBinding open = new LateBinding("Open");
					open.obj = JSConvert.ToObject(presentations.GetNonMissingValue(), ((INeedEngine)this).GetEngine());
					// The presentation is opened read-only and without a window, with the flags
					// named above passed positionally.
					ppPresExport = open.Call(new object[] {inputFile, ReadOnly, Untitled, WithWindow}, false, false, ((INeedEngine)this).GetEngine());
					closePresExport = true;
					LateBinding saveAs = new LateBinding("SaveAs");
					saveAs.obj = JSConvert.ToObject(ppPresExport, ((INeedEngine)this).GetEngine());
					saveAs.Call(new object[] {outputFile, SaveAsType_PDF, oIncludeDocProperties}, false, false, ((INeedEngine)this).GetEngine());
				}
				catch(Exception ppEx)
				{
					object ppExObj = Try.JScriptExceptionValue(ppEx, ((INeedEngine)this).GetEngine());
				}
				finally
				{
					if(closePresExport == true)
					{
						// Close has its own try, so a failure there still lets Quit run below.
						try
						{
							LateBinding close = new LateBinding("Close");
							close.obj = JSConvert.ToObject(ppPresExport, ((INeedEngine)this).GetEngine());
							close.Call(new object[] {false}, false, false, ((INeedEngine)this).GetEngine());
						}
						catch(Exception ppCloseEx)
						{
							object ppCloseExObj = Try.JScriptExceptionValue(ppCloseEx, ((INeedEngine)this).GetEngine());
						}
					}
					if(quitPpApp == true)
					{
						LateBinding quit = new LateBinding("Quit");
						quit.obj = JSConvert.ToObject(ppAppExport, ((INeedEngine)this).GetEngine());
						quit.Call(new object[] {}, false, false, ((INeedEngine)this).GetEngine());
					}
					ppPresExport = DBNull.Value;
					ppAppExport = DBNull.Value;
				}
			}
			
			// The output path was chosen to be absent beforehand, so its presence here means this
			// run's export created it.
			if(File.Exists(outputFile))
			{
				String pdfBase64Content = System.Convert.ToBase64String(File.ReadAllBytes(outputFile));
				// The output values are appended as the file name first, then the Base64 content.
				oCallParamsAccessor.OutputArgs.Add(outputFileName);
				oCallParamsAccessor.OutputArgs.Add(pdfBase64Content);
				// Success is recorded before the delete, so a failed delete still returns true and
				// leaves the PDF on disk.
				functionSucceeded = true;
				try
				{
					File.Delete(outputFile);
				}
				catch(Exception ex)
				{
					object fileDeleteObjEx = Try.JScriptExceptionValue(ex, ((INeedEngine)this).GetEngine());
				}
			}
		}
		catch(Exception exx){
			// Errors reaching here, such as a missing input file, have their Message added to
			// OutputErrors, and the full value is logged at error level for routine execution.
			object ex = Try.JScriptExceptionValue(exx, ((INeedEngine)this).GetEngine());
			
			ArrayList outputErrors = oCallParamsAccessor.OutputErrors;
			LateBinding message = new LateBinding("Message");
			message.obj = JSConvert.ToObject(ex, ((INeedEngine)this).GetEngine());
			outputErrors.Add(message.GetNonMissingValue());
			oLogger.LogOutput((int)Constants.LogLevel.Errors, (int)Constants.LogOpType.RoutineExecution, JSConvert.ToString(ex, true));
		}
		result = functionSucceeded;
	return result;
	}

	private void InitializeEngineInstance(){
	}
	public ExportPDF()
	{
		this.InitializeEngineInstance();
	}

	/// <summary>
	/// Excluded from serialization. After deserialization it is null, and GetEngine creates a new
	/// engine on first use.
	/// </summary>
	[NonSerialized()]
	private VsaEngine _engine;

	/// <summary>
	/// Creates the engine on the first call and reuses it afterwards unless SetEngine replaces it.
	/// </summary>
	VsaEngine INeedEngine.GetEngine()  {
	if(_engine == null){
	_engine = VsaEngine.CreateEngine();
	}
	return _engine;
	}

	void INeedEngine.SetEngine(VsaEngine value)  {
	_engine = value;
	}
}
