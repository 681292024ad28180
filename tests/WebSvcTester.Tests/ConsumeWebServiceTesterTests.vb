Imports Microsoft.Win32
Imports WebSvcTester
Imports Xunit

' The registry is shared state: these tests run one at a time and remove the keys they set.
<Collection("Registry")>
Public Class ConsumeWebServiceTesterTests
    Implements IDisposable

    Private Const CapturePathKey As String = "Software\Microsoft\Network Monitor\Configuration\Default\General\CapturePath"
    Private Const OpenCommandKey As String = "SOFTWARE\classes\Applications\netmon.exe\shell\open\command"

    ' The stand-in netmon.exe is copied beside the tests. The test host gives this folder with or
    ' without a trailing slash, and the tester adds file names to a folder ending in a backslash.
    Private ReadOnly testFolder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
    Private ReadOnly netmonFolder As String = testFolder & "\"

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(CapturePathKey, False)
        Registry.LocalMachine.DeleteSubKeyTree(OpenCommandKey, False)
    End Sub

    <Fact>
    Public Sub ClientWithoutSavedCaptureHasNoResponse()
        Registry.CurrentUser.CreateSubKey(CapturePathKey).SetValue("", netmonFolder & "CAPTURES\")
        Dim result As Integer = New ConsumeWebServiceTester().ConsumeWebServiceTest(testFolder & "/netmon.exe", False)
        Assert.Equal(WebSvcTestConsumeErrors.NO_RESPONSE, CType(result, WebSvcTestConsumeErrors))
    End Sub

    <Fact>
    Public Sub NoNetworkMonitorInTheRegistry()
        Dim result As Integer = New ConsumeWebServiceTester().ConsumeWebServiceTest(testFolder & "/netmon.exe", False)
        Assert.Equal(WebSvcTestConsumeErrors.NETMON_NOTFOUND, CType(result, WebSvcTestConsumeErrors))
    End Sub

    <Fact>
    Public Sub OpenCommandIsCutToTheNetmonFolderAndMissingClientIsReported()
        Registry.LocalMachine.CreateSubKey(OpenCommandKey).SetValue("", netmonFolder & "netmon.exe")
        Dim result As Integer = New ConsumeWebServiceTester().ConsumeWebServiceTest(testFolder & "/missing.exe", False)
        Assert.Equal(WebSvcTestConsumeErrors.APP_NOTFOUND, CType(result, WebSvcTestConsumeErrors))
    End Sub

End Class
