Imports Microsoft.VisualBasic.FileSystem
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.Win32

Public Class ConsumeWebServiceTester

    Private Const REG_PATH As String = "SOFTWARE\Microsoft\Consume Web Service Tester"
    Private Const REG_CURRENTUSER_NETMON_PATH As String = "Software\Microsoft\Network Monitor\Configuration\Default\General\CapturePath"
    Private Const REG_SERVER_NETMON_PATH As String = "SOFTWARE\classes\Applications\netmon.exe\shell\open\command"

    ''' <summary>
    ''' Returns 0 on success, 1 with no SOAP response, 2 without netmon, 3 or 4 when the capture
    ''' file is missing, and 9 when the assembly fails the release check.
    ''' </summary>
    Public Function ConsumeWebServiceTest(ByVal strApp As String, ByVal bGold As Boolean) As Integer
        Dim strNMPath As String = ""
        Dim stCapFile As String
        Dim nCapLen As Long
        Dim result As Integer = 1
        Dim intPid As Integer
        Dim stSoap As String
        Dim intVal1 As Integer = 0
        Dim intVal2 As Integer = 0

        Dim strSoap, strWS As String

        Try
            'Sending SoapRequest using ASMX, check results
            Dim nFileNum As Integer = FreeFile()
            Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG_PATH, False)
            Dim net As String
            If Not key Is Nothing Then
                net = key.GetValue("Net", "1")
                key.Close()
            Else
                net = 1
            End If

            'Get the netmon directory - Default to the current user, but look for the server
            'if not defined.  Current user could be compiled with VB for import into the
            'SMS Console as an integrated task in SMS 2.0.
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(REG_CURRENTUSER_NETMON_PATH, False)
            If Not key Is Nothing Then
                strNMPath = key.GetValue("", "")
                key.Close()
            End If
            If strNMPath = "" Then
                key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG_SERVER_NETMON_PATH)
                If Not key Is Nothing Then
                    strNMPath = key.GetValue("", "")
                    key.Close()
                End If
                If strNMPath = "" Then
                    result = 2
                    Return result
                Else
                    ' The server value is the open command. Keeping everything up to the last
                    ' backslash leaves the program folder, so "C:\NM\netmon.exe" becomes "C:\NM\".
                    strNMPath = strNMPath.Substring(0, strNMPath.LastIndexOf("\") + 1)
                End If
            Else
                ' The per-user value names the capture folder. Cutting at the second-to-last
                ' backslash keeps its parent, so "C:\NM\CAPTURES\" becomes "C:\NM\", the folder
                ' with netmon.exe.
                strNMPath = strNMPath.Substring(0, strNMPath.LastIndexOf("\", strNMPath.LastIndexOf("\") - 1) + 1)
            End If

            ' The catch block reads intPid as a stage. -1 means netmon was never started (2), a
            ' positive value means it is still running and must be closed (4), and 0 means it was
            ' closed before the capture file was read (3).
            intPid = -1
            stCapFile = "test" & CType(DateTime.Now.ToFileTime(), String)
            intPid = Shell(strNMPath & "netmon.exe /net:" & net & " /autostart", AppWinStyle.MinimizedFocus)
            ' Waits for the client to exit, so the capture covers its whole run.
            Shell(strApp, AppWinStyle.NormalFocus, True)
            ' SendKeys types into the focused window, so netmon must be activated first.
            AppActivate(intPid)
            SendKeys.SendWait("{F11}")
            SendKeys.SendWait("%F")
            SendKeys.SendWait("A")
            ' This name must match the file opened below from the CAPTURES folder.
            SendKeys.SendWait(stCapFile)
            SendKeys.SendWait("~")
            SendKeys.SendWait("%F")
            SendKeys.SendWait("x")
            intPid = 0
            FileOpen(nFileNum, strNMPath & "CAPTURES\" & stCapFile & ".cap", OpenMode.Binary, OpenAccess.Read)
            nCapLen = FileLen(strNMPath & "CAPTURES\" & stCapFile & ".cap")
            stSoap = InputString(nFileNum, CType(nCapLen, Integer))
            FileClose(nFileNum)

            'find out if the environment is coherent with the current
            'service. This check can assure that there isn't any system 
            'cache problem
            intVal1 = stSoap.IndexOf("<soap:Body>")
            strSoap = ""
            If (intVal1 > 1) Then
                ' Skips the 11 characters of "<soap:Body>" plus the "<" of the first body element,
                ' so "<soap:Body><Add xmlns=" gives "Add".
                intVal1 += 12
                intVal2 = stSoap.IndexOf(" ", intVal1)
                strSoap = stSoap.Substring(intVal1, (intVal2 - intVal1))
                ' Skips `xmlns="`. The namespace ends at its closing quote, whether or not the
                ' element has parameters.
                intVal1 = stSoap.IndexOf("xmlns", intVal1) + 7
                intVal2 = stSoap.IndexOf("""", intVal1)
                strWS = stSoap.Substring(intVal1, (intVal2 - intVal1))
            End If

            'find a SOAP message
            intVal2 = stSoap.IndexOf(strSoap & "Response")
            If (intVal2 < 1) Then
                result = 1
            Else
                result = 0
                'if we are on a release, look for a class in the assembly
                If (bGold) Then
                    Dim types As Type()
                    Dim methodTest As Boolean = False
                    Dim asmType As Type
                    Dim methods As MethodInfo()
                    Dim method As MethodInfo

                    'we suppose that the web svc interface has contains at least
                    'one not-private method
                    Dim asm As [Assembly] = [Assembly].LoadFrom(strApp)
                    types = asm.GetTypes()
                    For Each asmType In types
                        If (asmType.IsPublic = True) Then
                            ' Only the type's own methods count, since every public type inherits
                            ' public methods such as ToString from Object.
                            methods = asmType.GetMethods(BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static)
                            For Each method In methods
                                If (method.IsPublic = True) Then
                                    methodTest = True
                                    Exit For
                                End If
                            Next
                        End If
                        If (methodTest) Then
                            Exit For
                        End If
                    Next

                    If (Not methodTest) Then
                        result = 9
                    End If

                End If
            End If

        Catch ex As FileNotFoundException
            If intPid > 0 Then
                AppActivate(intPid)
                SendKeys.SendWait("{F11}")
                SendKeys.SendWait("%F")
                SendKeys.SendWait("x")
                result = 4
            End If
            If intPid = -1 Then
                result = 2
            End If
            If intPid = 0 Then
                result = 3
            End If
        Catch ex2 As BadImageFormatException
            ' LoadFrom throws this for a file that is not a .NET assembly.
            result = 9

        End Try

        ConsumeWebServiceTest = result
    End Function

    ''' <summary>
    ''' Uses the public key in PublicKey.xml with PKCS#1 v1.5 padding, so the input length is
    ''' limited by the key size.
    ''' </summary>
    Private Sub encryptString(ByVal str As String, ByRef outbuf As Byte())
        Dim xmlstring As String = File2String("PublicKey.xml")
        Dim RSA As New RSACryptoServiceProvider()
        Dim streamBytes As Byte() 'Holds the bytes of our string to encrypt
        Dim asciiEnc As New ASCIIEncoding()
        RSA.FromXmlString(xmlstring)
        'Convert our string to bytes. The strings do not like to be encrypted.
        streamBytes = asciiEnc.GetBytes(str)
        'Encrypt the stream of bytes without OAEP. Change the second parameter to true if you have the OS support it.
        outbuf = RSA.Encrypt(streamBytes, False)
    End Sub

    Private Function File2String(ByVal fname As String) As String
        Dim fi As New FileInfo(fname)
        Dim thebuf As Byte()
        ReDim thebuf(fi.Length - 1)
        Dim fs As FileStream = File.OpenRead(fname)
        fs.Read(thebuf, 0, thebuf.Length)
        fs.Close()
        File2String = (New ASCIIEncoding()).GetString(thebuf)
    End Function

End Class
