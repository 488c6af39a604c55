' Holds shared settings and helpers for a tool that finds, inspects, starts and stops three
' locally installed Windows services. The install root is read from the registry and cached, and
' every executable path, presence check, service name, version and status is derived from it in
' that order. Start and stop methods open a ServiceController for each call, report the outcome as
' a Boolean, and send exceptions to SystemError, which shows a message box. The constructor
' unlocks the Chilkat library for the instance and reports a failed unlock the same way.
Imports System.ServiceProcess
Imports System.Security.Cryptography

Imports Chilkat
Imports System.IO
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Windows

Public Class clsGlobals

    Public Property MyTheme As New clsTheme

    ''' <summary>
    ''' Set only when SystemError cannot show its message box, so the description is kept here
    ''' instead.
    ''' </summary>
    Public Property SystemErrorLast As String = ""
    Public Property PSL As String = "Seldelio Software"
    Public Property AppName As String = "WhosOn"

    Public Property AppTitle As String = "WhosOn Server"
    Public Property AppDomain As String = "http://www.vendor.example"
    Public Property AppOrderPage As String = "http://www.vendor.example/pricing/"
    Public Property ApplicationMainWindow As WhosOnUpdate.MainWindow
    Public Property Registry As clsRegistry = New clsRegistry
    ''' <summary>
    ''' Shared encryptor; its constructor derives the key and IV, so creating this object prepares
    ''' it for immediate use.
    ''' </summary>
    Public Property StringEncrypt As New WhosOnUpdate.clsEncryptor()

    ''' <summary>
    ''' An empty string in these cache fields means "not resolved yet", so each getter keeps
    ''' retrying until it gets a non-empty value.
    ''' </summary>
    Private strDataPath As String = ""
    Private strRootPath As String = ""
    Private strLocalServiceName As String = ""
    Private strLocalGatewayServiceName As String = ""
    Private strLocalWebClientServerServiceName As String = ""


    Sub New()
        ' Runs when the object is created, so a failed unlock shows an error dialog at that point.
        ChilkatUnlock()
    End Sub
    ''' <summary>
    ''' VB runs field initializers before the constructor body, so this is False when ChilkatUnlock
    ''' first runs and guards against a second unlock on the same instance.
    ''' </summary>
    Private blnChilkatUnlocked As Boolean = False
    Private Sub ChilkatUnlock()
        ' Exceptions from the library are swallowed silently and leave the flag False, so a later
        ' call would try again.
        Try
            If Not blnChilkatUnlocked Then
                Dim chg As Chilkat.Global = New Chilkat.Global
                ' UnlockBundle reports success as a Boolean; UnlockStatus is added to the error
                ' text to help diagnose a refusal.
                blnChilkatUnlocked = chg.UnlockBundle("CHILKAT_UNLOCK_CODE")
                If blnChilkatUnlocked = False Then
                    SystemError("TGlobals", $"Chilkat Serial Failed {chg.UnlockStatus}")
                End If
            End If
        Catch
        End Try
    End Sub
#Region "Application ROOT Path etc.."
    ''' <summary>
    '''   This is the key file path  to the ROOT of all three internal applications ( Server, Store, Station )
    '''   Never look for paths within other modules, always derive them from this path.
    '''   NOTE: if modules maintain config files or resource files of their on they should also be stored in this root.
    '''   (MyDocs, Document Data Files, Store Library Path, Template Path, Config files for apps, etc...)
    ''' </summary>
    Public ReadOnly Property ApplicationRoot() As String
        Get
            If strRootPath.Length = 0 Then
                ' Cached after the first non-empty read. The paths below join file names directly
                ' onto this value, so it must end with a separator.
                strRootPath = Registry.Item("RootPath").AppendBackSlashIfMissing
            End If

            Return strRootPath
        End Get
    End Property

    ''' <summary>
    ''' Path to the Data Path (DDF file for now)
    ''' </summary>
    Public ReadOnly Property DataPath As String
        Get
            If strDataPath.Length = 0 Then
                ' Uses the same lazy caching as ApplicationRoot, but reads the DDFPath registry
                ' value.
                strDataPath = Registry.Item("DDFPath").AppendBackSlashIfMissing
            End If

            Return strDataPath
        End Get
    End Property

    Public ReadOnly Property ApplicationServerExePath As String
        Get
            Try
                ' Returns "" rather than Nothing when the file is absent or the check throws, so
                ' callers can safely test Length.
                If My.Computer.FileSystem.FileExists($"{ApplicationRoot}WhosOnServer.exe") Then
                    Return $"{ApplicationRoot}WhosOnServer.exe"
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property ApplicationGatewayExePath As String
        Get
            Try
                ' Checks presence first, which repeats the same FileExists test; the result
                ' matches a single direct check.
                If ApplicationGatewayServerPresent Then
                    If My.Computer.FileSystem.FileExists($"{ApplicationRoot}WhosOnGateway.exe") Then
                        Return $"{ApplicationRoot}WhosOnGateway.exe"
                    End If
                End If
                Return ""
            Catch
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property ApplicationWebClientServerExePath As String
        Get
            Try
                If ApplicationWebClientServerPresent Then
                    ' The web client server lives in a WebClient subfolder of the root, not in the
                    ' root itself.
                    If My.Computer.FileSystem.FileExists($"{ApplicationRoot}WebClient\Server.exe") Then
                        Return $"{ApplicationRoot}WebClient\Server.exe"
                    End If
                End If
                Return ""
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property ApplicationServerCorePresent As Boolean
        Get
            Try
                ' Any exception, for example from a malformed root path, counts as "not present".
                If My.Computer.FileSystem.FileExists($"{ApplicationRoot}WhosOnServer.exe") Then
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property ApplicationGatewayServerPresent As Boolean
        Get
            Try
                If My.Computer.FileSystem.FileExists($"{ApplicationRoot}WhosOnGateway.exe") Then
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Get
    End Property
    Public ReadOnly Property ApplicationWebClientServerPresent As Boolean
        Get
            Try
                If My.Computer.FileSystem.FileExists($"{ApplicationRoot}WebClient\Server.exe") Then
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Get
    End Property


    Public ReadOnly Property ApplicationServerServiceName As String
        Get
            ' Each service name is fixed for its component and cached only once its executable is
            ' found. Until then "" is returned and the file check repeats on every call, so a
            ' component installed later is picked up.
            If strLocalServiceName.Length = 0 Then

                ' An empty name here makes the status, start and stop members below treat the
                ' service as absent.
                If ApplicationServerCorePresent Then
                    strLocalServiceName = "WhosOnServer"
                End If
            End If

            Return strLocalServiceName
        End Get
    End Property
    Public ReadOnly Property ApplicationGatewayServiceName As String
        Get
            If strLocalGatewayServiceName.Length = 0 Then
                If ApplicationGatewayServerPresent Then
                    strLocalGatewayServiceName = "WhosOnGateway"
                End If
            End If

            Return strLocalGatewayServiceName
        End Get
    End Property
    Public ReadOnly Property ApplicationWebClientServerServiceName As String
        Get
            If strLocalWebClientServerServiceName.Length = 0 Then
                If ApplicationWebClientServerPresent Then
                    strLocalWebClientServerServiceName = "WhosOnWebClientServer"
                End If
            End If

            Return strLocalWebClientServerServiceName
        End Get
    End Property


    Public ReadOnly Property ApplicationServerExeVersion As String
        Get
            Try
                ' Keeps two outcomes apart: a missing file gives "No local instance.", while an
                ' exception gives "". FileVersion can be Nothing if the executable has no version
                ' resource.
                If My.Computer.FileSystem.FileExists(ApplicationServerExePath) Then
                    With FileVersionInfo.GetVersionInfo(ApplicationServerExePath)
                        Return .FileVersion
                    End With

                Else
                    Return "No local instance."
                End If
            Catch
                Return ""

            End Try
        End Get
    End Property
    Public ReadOnly Property ApplicationGatewayExeVersion As String
        Get
            Try
                ' Uses the same two failure strings as the server version, based on the gateway
                ' path, which is "" when the gateway is absent.
                If My.Computer.FileSystem.FileExists(ApplicationGatewayExePath) Then
                    With FileVersionInfo.GetVersionInfo(ApplicationGatewayExePath)
                        Return .FileVersion
                    End With
                Else
                    Return "No local instance."

                End If
            Catch
                Return ""

            End Try
        End Get
    End Property
    Public ReadOnly Property ApplicationWebClientServerExeVersion As String
        Get
            Try
                ' Same pattern, based on the web client server path under the WebClient subfolder.
                If My.Computer.FileSystem.FileExists(ApplicationWebClientServerExePath) Then
                    With FileVersionInfo.GetVersionInfo(ApplicationWebClientServerExePath)
                        Return .FileVersion
                    End With

                Else
                    Return "No local instance."
                End If
            Catch
                Return ""

            End Try
        End Get
    End Property

    Public ReadOnly Property ApplicationServiceStatus As String
        Get
            Try
                ' With no resolved name the service is reported as "Not Installed" without
                ' contacting the service manager.
                If ApplicationServerServiceName.Length > 0 Then
                    ' Creating a ServiceController does not check that the service exists. Reading
                    ' Status on an unregistered service throws, and the Catch turns that into "Not
                    ' Installed". Any other status, such as Stopped or Running, is returned as its
                    ' enum name.
                    Using oServiceController = New ServiceController(ApplicationServerServiceName)
                        If oServiceController IsNot Nothing Then
                            Return oServiceController.Status.ToString
                        End If
                        Return "Not Installed"
                    End Using
                Else
                    Return "Not Installed"
                End If
            Catch
                Return "Not Installed"

            End Try
        End Get
    End Property

    Public ReadOnly Property ApplicationGatewayServiceStatus As String
        Get
            Try
                If ApplicationGatewayServiceName.Length > 0 Then
                    ' Same status lookup as the server service, using the gateway service name.
                    Using oServiceController = New ServiceController(ApplicationGatewayServiceName)
                        If oServiceController IsNot Nothing Then
                            Return oServiceController.Status.ToString
                        End If
                        Return "Not Installed"
                    End Using
                Else
                    Return "Not Installed"
                End If
            Catch
                Return "Not Installed"
            End Try
        End Get
    End Property

    Public ReadOnly Property ApplicationWebClientServerServiceStatus As String
        Get
            Try
                If ApplicationWebClientServerServiceName.Length > 0 Then
                    ' Same status lookup as the server service, using the web client server
                    ' service name.
                    Using oServiceController = New ServiceController(ApplicationWebClientServerServiceName)
                        If oServiceController IsNot Nothing Then
                            Return oServiceController.Status.ToString
                        End If
                        Return "Not Installed"
                    End Using
                Else
                    Return "Not Installed"
                End If
            Catch
                Return "Not Installed"
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Returns True once a Stopped service reaches Running, or if it is already Running or
    ''' StartPending. Any other state, such as Paused or StopPending, returns False. A missing name
    ''' also returns False.
    ''' </summary>
    Public Function ApplicationServiceStart() As Boolean
        Try
            If ApplicationServerServiceName.Length > 0 Then
                Using oServiceController = New ServiceController(ApplicationServerServiceName)
                    If oServiceController.Status = ServiceControllerStatus.Stopped Then
                        Dim oTimeOut = TimeSpan.FromSeconds(5)
                        oServiceController.Start()
                        ' Waits up to 5 seconds. If Running is not reached in time, WaitForStatus
                        ' throws, the Catch calls SystemError, and the method returns False.
                        oServiceController.WaitForStatus(ServiceControllerStatus.Running, oTimeOut)
                        Return True
                    Else
                        If (oServiceController.Status = ServiceControllerStatus.Running) = False And (oServiceController.Status = ServiceControllerStatus.StartPending) = False Then
                            Return False
                        End If
                    End If
                End Using
                Return True
            Else
                Return False
            End If
        Catch
            SystemError("ApplicationServiceStart")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Unlike the server start, this does not wait: True means only that Start was issued. Any
    ''' state other than Stopped returns False, including a service that is already Running.
    ''' </summary>
    Public Function ApplicationGatewayServiceStart() As Boolean
        Try
            If ApplicationGatewayServiceName.Length > 0 Then
                Using ServiceController = New ServiceController(ApplicationGatewayServiceName)
                    If ServiceController IsNot Nothing Then
                        If ServiceController.Status = ServiceControllerStatus.Stopped Then
                            ServiceController.Start()
                            Return True
                        Else
                            Return False
                        End If
                    End If
                End Using
                Return False
            Else
                Return False
            End If
        Catch
            SystemError("ApplicationGatewayServiceStart")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same behaviour as the gateway start: no wait, and True only when a Stopped service was sent
    ''' Start.
    ''' </summary>
    Public Function ApplicationWebClientServerServiceStart() As Boolean
        Try
            If ApplicationWebClientServerServiceName.Length > 0 Then
                Using ServiceController = New ServiceController(ApplicationWebClientServerServiceName)
                    If ServiceController IsNot Nothing Then
                        If ServiceController.Status = ServiceControllerStatus.Stopped Then
                            ServiceController.Start()
                            Return True
                        Else
                            Return False
                        End If
                    End If
                End Using
                Return False
            Else
                Return False
            End If
        Catch
            SystemError("ApplicationBotServerServiceStart")
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Acts only on a Running service, then waits up to 5 seconds for Stopped; a timeout throws
    ''' into the Catch. Stopped, paused or pending states return False.
    ''' </summary>
    Public Function ApplicationServiceStop() As Boolean
        Try
            If ApplicationServerServiceName.Length > 0 Then
                Using ServiceController = New ServiceController(ApplicationServerServiceName)
                    If ServiceController IsNot Nothing Then
                        If ServiceController.Status = ServiceControllerStatus.Running Then
                            Dim oTimeOut = TimeSpan.FromSeconds(5)
                            ServiceController.Stop()
                            ServiceController.WaitForStatus(ServiceControllerStatus.Stopped, oTimeOut)
                            Return True
                        Else
                            Return False
                        End If
                    End If
                End Using
                Return False
            Else
                Return False
            End If
        Catch
            SystemError("ApplicationServiceStop")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Does not wait for the stop to finish, so True means only that Stop was issued to a Running
    ''' service.
    ''' </summary>
    Public Function ApplicationGatewayServiceStop() As Boolean
        Try
            If ApplicationGatewayServiceName.Length > 0 Then
                Using ServiceController = New ServiceController(ApplicationGatewayServiceName)
                    If ServiceController IsNot Nothing Then
                        If ServiceController.Status = ServiceControllerStatus.Running Then
                            ServiceController.Stop()
                            Return True
                        Else
                            Return False
                        End If
                    End If
                End Using
                Return False
            Else
                Return False
            End If
        Catch
            SystemError("ApplicationGatewayServiceStop")
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Same behaviour as the gateway stop: no wait, and False for any state other than Running.
    ''' </summary>
    Public Function ApplicationWebClientServerServiceStop() As Boolean
        Try
            If ApplicationWebClientServerServiceName.Length > 0 Then
                Using ServiceController = New ServiceController(ApplicationWebClientServerServiceName)
                    If ServiceController IsNot Nothing Then
                        If ServiceController.Status = ServiceControllerStatus.Running Then
                            ServiceController.Stop()
                            Return True
                        Else
                            Return False
                        End If
                    End If
                End Using
                Return False
            Else
                Return False
            End If
        Catch
            SystemError("ApplicationWebClientServerServiceStop")
            Return False
        End Try


    End Function


    ''' <summary>
    ''' With no ErrDesc, the text comes from the VB Err object, so calling this from a Catch block
    ''' reports the exception that was just caught.
    ''' </summary>
    Public Sub SystemError(ProcName As String, Optional ByRef ErrDesc As String = "")
        Dim strDesc As String
        If ErrDesc.Length > 0 Then
            strDesc = ErrDesc
        Else
            strDesc = Err.Description
        End If
        Try
            ' Trims in steps. For a 400-character text with two CRLFs, it is first cut to 300,
            ' then each CRLF becomes a space (298), then it is cut to 170 plus "...", giving 173
            ' characters.
            If strDesc.Length > 300 Then
                strDesc = Mid(strDesc, 1, 300)
            End If
            strDesc = Replace(strDesc, vbCrLf, " ")

            If strDesc.Length > 170 Then
                strDesc = Mid(strDesc, 1, 170) & "..."

            End If

            ' Shows a modal WPF dialog that blocks the caller until it is dismissed. If showing
            ' the dialog throws, the Catch stores the description in SystemErrorLast instead.
            MessageBox.Show($"{strDesc} From {ProcName}", "A System Error Has Occurred", MessageBoxButton.OK, MessageBoxImage.Error)
        Catch
            SystemErrorLast = Err.Description
        End Try

    End Sub

#End Region

End Class
