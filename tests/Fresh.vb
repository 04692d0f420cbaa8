Imports Microsoft.Win32
Imports Xunit
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'Each test starts and ends with no Selravio keys in the registry, which all tests share.
Public MustInherit Class Fresh
    Implements IDisposable
    Protected Sub New()
        Dispose()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.LocalMachine.DeleteSubKeyTree("Software\Selravio", False)
        Registry.CurrentUser.DeleteSubKeyTree("Software\Selravio", False)
    End Sub
End Class
