Imports Microsoft.Win32
Imports Xunit
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'Each test starts and ends with no Selravio keys in the registry, which all tests share, and with a new
'store for the Active Directory stand-in.
Public MustInherit Class Fresh
    Implements IDisposable
    Protected ReadOnly StorePath As String = IO.Path.Combine(IO.Path.GetTempPath(), "adsiedit-tests.xml")
    Protected Sub New()
        Dispose()
        Environment.SetEnvironmentVariable("AD_STANDIN_STORE", StorePath)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.LocalMachine.DeleteSubKeyTree("Software\Selravio", False)
        Registry.CurrentUser.DeleteSubKeyTree("Software\Selravio", False)
        IO.File.Delete(StorePath)
    End Sub
End Class
