' Q1: a program loads QualeLia as an extension, from its folder holding QualeLia.dll and QualeLia.ver.xml.
Public Class Q1_LoadExtensionTests
    <Fact> Sub LoadExtension_CopiesLoadsAndInitialisesClsUpdateLinesDocs()
        Dim Tmp = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Path.GetRandomFileName)).FullName
        Environment.SetEnvironmentVariable("B1STUB_SERVER", Tmp)
        Environment.SetEnvironmentVariable("B1STUB_COMPANYDB", "SBOQ1")
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Tmp) ' the user's application data: the local folders
        Assert.True(SBOTools.Connect(), SBOTools.LastErrorString)
        Dim Prog = Directory.CreateDirectory(Path.Combine(Tmp, "Prog")).FullName
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QualeLia.dll"), Path.Combine(Prog, "QualeLia.dll"))
        Dim Deps = {"LorriNo.dll", "ObsaTix.dll", "Interop.SAPbobsCOM.dll", "Interop.SAPbouiCOM.dll", "ADODB.dll", "System.Resources.Extensions.dll", "System.Memory.dll", "System.Buffers.dll", "System.Runtime.CompilerServices.Unsafe.dll", "System.Numerics.Vectors.dll"}
        Dim Ver = <Extension><Version>1.0</Version><FilesDependencies><%= From d In Deps Select <File><%= d %></File> %></FilesDependencies></Extension>
        Ver.Save(Path.Combine(Prog, "QualeLia.ver.xml"))
        Dim Logo = Path.Combine(Path.GetTempPath, "SYMETIX_UPDDOCLINES", "LogoRightClick.jpg")
        File.Delete(Logo)

        Dim Ext = SBOTools.LoadExtension("QualeLia", "clsUpdateLinesDocs", "Q1Host", Prog)

        Assert.True(Runtime.Remoting.RemotingServices.IsTransparentProxy(Ext))
        Assert.Equal("QualeLia.clsUpdateLinesDocs", Ext.GetType.FullName)
        Assert.Equal("Q1Host", Ext.AppName)
        Assert.Equal(Prog, Ext.DefaultDirectory)
        For Each Folder In {"Shared", "Q1Host"}
            Assert.True(File.Exists(Path.Combine(Tmp, "ZalteRen", Folder, "QualeLia", "QualeLia.dll")), Folder)
            Assert.True(File.Exists(Path.Combine(Tmp, "ZalteRen", Folder, "QualeLia", "LorriNo.dll")), Folder)
        Next
        Assert.True(File.Exists(Logo))
    End Sub
End Class
