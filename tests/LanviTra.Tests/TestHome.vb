''' <summary>
''' One install folder for the whole test run: CTSIPC_HOME points at a temporary folder whose
''' Bin\CTGlobal.config names a data root beside it, as the installer lays it out. LanviTra's
''' singletons read these once, so every test shares them.
''' </summary>
Public NotInheritable Class TestHome
    Public Shared ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "ctsipc-test-" & Guid.NewGuid.ToString("N"))
    Public Shared ReadOnly Data As String = Path.Combine(Home, "Data")

    Shared Sub New()
        Directory.CreateDirectory(Path.Combine(Home, "Bin"))
        Directory.CreateDirectory(Path.Combine(Data, "Config"))
        File.WriteAllText(Path.Combine(Home, "Bin", "CTGlobal.config"), _
            "<Configuration><CogDataHome>" & Data & "</CogDataHome><ServerShutDownToken>tok</ServerShutDownToken></Configuration>")
        Environment.SetEnvironmentVariable("CTSIPC_HOME", Home)
        Environment.SetEnvironmentVariable("CT_Instance", "Inst1")
        Environment.SetEnvironmentVariable("CT_APPName", "TestApp")
    End Sub

    Public Shared Sub Ensure()
    End Sub
End Class
