' Stand-in for the commercial Chilkat zip component, which no registry here serves. It holds only
' the members Setup.vb calls. UnlockComponent is the component's licence check and refuses every
' code, so the zip stays locked: as the real component does then, each Append call and WriteExe
' does nothing and returns False.
Namespace Chilkat
Public Class Zip
    Public Property AutoTemp As Boolean
    Public Property ExeSilentProgress As Boolean
    Public Property ExeNoInterface As Boolean
    Public Property ExeFinishNotifier As Boolean
    Public Property ExeWaitForSetup As Boolean
    Public Property TempDir As String
    Public Property AutoRun As String
    Public Property AutoRunParams As String
    Public Property ExeUnzipDir As String
    Public Property ExeIconFile As String
    Public Property OemCodePage As Integer

    Public Function UnlockComponent(unlockCode As String) As Boolean
        Return False
    End Function

    Public Function AppendOneFileOrDir(path As String, saveExtraPath As Boolean) As Boolean
        Return False
    End Function

    Public Function AppendData(fileName As String, data As Byte()) As Boolean
        Return False
    End Function

    Public Function AppendString(fileName As String, text As String) As Boolean
        Return False
    End Function

    Public Function WriteExe(exePath As String) As Boolean
        Return False
    End Function

    Public Sub Dispose()
    End Sub
End Class
End Namespace
