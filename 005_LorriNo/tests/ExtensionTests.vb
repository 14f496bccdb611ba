' An extension DLL loaded from its folder into its own AppDomain.
Public Class ExtensionTests
    <Fact> Sub LoadExtension_CopiesTheFilesAndInitialisesTheInstanceInItsOwnDomain()
        TestCompany.Connect("L17")
        ' The extension is a copy of this test assembly; its class is L17Extension below.
        Dim bin = AppDomain.CurrentDomain.BaseDirectory, dir = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)).FullName
        IO.File.Copy(IO.Path.Combine(bin, "LorriNo.Tests.dll"), IO.Path.Combine(dir, "LorriNo.Tests.dll"))
        Dim deps = {"LorriNo.dll", "ObsaTix.dll", "Interop.SAPbobsCOM.dll", "Interop.SAPbouiCOM.dll", "ADODB.dll", "Mono.Data.Sqlite.dll"}
        IO.File.WriteAllText(IO.Path.Combine(dir, "LorriNo.Tests.ver.xml"), "<Extension><Version>1.0.3</Version><FilesDependencies>" &
                             String.Concat(deps.Select(Function(d) "<File>" & IO.Path.Combine(bin, d) & "</File>")) & "</FilesDependencies></Extension>")
        Dim app = "L17" & Guid.NewGuid.ToString("N")
        Dim ext = SBOTools.LoadExtension("LorriNo.Tests", "L17Extension", app, dir)
        Assert.True(Runtime.Remoting.RemotingServices.IsTransparentProxy(ext))
        Assert.Equal("LorriNo.Tests|L17|" & dir, ext.ToString)
        Dim hub = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ZalteRen")
        Assert.Equal("1.0.3", IO.File.ReadAllText(IO.Path.Combine(hub, "Shared", "LorriNo_Tests", "LorriNo.Tests.ver.xml")))
        Assert.True(IO.File.Exists(IO.Path.Combine(hub, app, "LorriNo_Tests", "LorriNo.dll")))
        IO.Directory.Delete(IO.Path.Combine(hub, app), True)
    End Sub
End Class

''' <summary>The extension LoadExtension creates: it tells its domain, the company it was given and its folder.</summary>
Public Class L17Extension
    Inherits clsExtensionBase
    Private Company As String

    Public Overrides Sub init(pApp As SAPbouiCOM.Application, pComp As SAPbobsCOM.Company)
        MyBase.init(pApp, pComp)
        Company = SBOTools.SBOcomp.CompanyDB
    End Sub

    Public Overrides Function ToString() As String
        Return AppDomain.CurrentDomain.FriendlyName & "|" & Company & "|" & DefaultDirectory
    End Function
End Class
