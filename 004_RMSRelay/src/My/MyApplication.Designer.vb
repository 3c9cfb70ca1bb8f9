Option Compare Text
Option Strict On
Option Explicit On


Namespace My

    Partial Friend Class MyApplication

        Private dttFirstWinFormsDisplayPaintException As DateTime = DateTime.MinValue
        Private intWinFormsDisplayPaintExceptionCount As Integer = 0
        Private Const intMaxWinFormsDisplayPaintExceptions As Integer = 10
        Private Const intWinFormsDisplayPaintExceptionWindowSeconds As Integer = 60 '1 minute window...

        Private dttFirstWinFormsDisposedTextBoxException As DateTime = DateTime.MinValue
        Private intWinFormsDisposedTextBoxExceptionCount As Integer = 0
        Private Const intMaxWinFormsDisposedTextBoxExceptions As Integer = 10
        Private Const intWinFormsDisposedTextBoxExceptionWindowSeconds As Integer = 60

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = False
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = My.Forms.Main
        End Sub

        Private Sub MyApplication_Startup(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            'log UnhandledException events in other threads
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnDomainUnhandled
            'further supress UnobservedTaskException (that might come from terminating process)
            AddHandler System.Threading.Tasks.TaskScheduler.UnobservedTaskException, AddressOf OnUnobservedTask
        End Sub

        Private Sub MyUnhandledException(s As Object, e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException

            If Globals.IsThreadAbortException(e.Exception) Then e.ExitApplication = False : Exit Sub

            If IsWinFormsDisplayPaintException(e.Exception) Then
                If IgnoreWinFormsDisplayPaintException(e.Exception) Then
                    'Ignore this specific known transient visual/icon paint exception.
                    e.ExitApplication = False
                    Exit Sub
                End If
            End If

            If IsWinFormsDisposedTextBoxMouseUpException(e.Exception) Then
                If IgnoreWinFormsDisposedTextBoxException(e.Exception) Then
                    'Ignore this known transient UI-shutdown/text-selection exception.
                    e.ExitApplication = False
                    Exit Sub
                End If
            End If

            Globals.CheckObjReferences("Unhandled exception")

            ReportUnhandledException(s, e.Exception, "MyUnhandledException")

            Globals.blnRestart = True

        End Sub


        Private Sub OnDomainUnhandled(s As Object, e As UnhandledExceptionEventArgs)
            Dim ex As Exception = TryCast(e.ExceptionObject, Exception)
            If Globals.IsThreadAbortException(ex) Then Exit Sub 'the framework is terminating this thread.. let it happen
            ReportUnhandledException(s, ex, "OnDomainUnhandled")
            End
        End Sub

        Private Sub OnUnobservedTask(s As Object, e As Threading.Tasks.UnobservedTaskExceptionEventArgs)
            If Not e Is Nothing Then e.SetObserved()
        End Sub

        Private Sub ReportUnhandledException(s As Object, e As Exception, strType As String)
            If Globals.IsThreadAbortException(e) Then Exit Sub 'also in that case we want the framework to handle the exception without logging
            Const strNamespace As String = "RMS_Relay."

            Dim strMessage As String

            Try
                strMessage = Globals.TimestampEx(False) & " [" & Globals.strProductVersion & "] " & s.ToString & ": " & vbCrLf & e.ToString & vbCrLf & e.TargetSite.ToString & vbCrLf & vbCrLf
                My.Computer.FileSystem.WriteAllText(Globals.strExceptionsDirectory & "Unhandled Exceptions " & Format(DateTime.UtcNow(), "yyyyMMdd") & ".log", strMessage, True)
                Globals.CheckObjReferences("Unhandled exception")
                Globals.blnRestart = True
            Catch
            End Try

            Try
                Dim _MessageTop As String = ""
                Dim strStackTrace As String = GetExceptionStackTrace(e)
                If strStackTrace <> "" Then
                    _MessageTop = strStackTrace.Replace(vbCrLf, "$").Replace("   at ", " ")
                End If

                For i As Integer = 1 To 100
                    Dim intLeft As Integer = _MessageTop.IndexOf(CChar("("))
                    If intLeft >= 0 Then
                        Dim intRight As Integer = _MessageTop.IndexOf(CChar(")"), intLeft)
                        If intRight >= 0 Then
                            _MessageTop = _MessageTop.Substring(0, intLeft) & _MessageTop.Substring(intRight + 1)
                        Else
                            Exit For
                        End If
                    Else
                        Exit For
                    End If
                Next i

                _MessageTop = _MessageTop.Replace("  ", " ").Trim   'remove double " "

                Dim _intNamespace As Integer = _MessageTop.IndexOf(strNamespace)
                If _intNamespace > 0 Then _MessageTop = _MessageTop.Substring(_intNamespace)
                _MessageTop = _MessageTop.Replace(strNamespace, "RR.").Replace("System.Windows.Forms.", "SWF.")

                Dim _Exception As Exception = e
                Dim _MessageBottom As String = _Exception.Message.Trim
                While Not IsNothing(_Exception.InnerException)
                    _Exception = _Exception.InnerException
                    If Not String.IsNullOrWhiteSpace(_Exception.Message) Then _MessageBottom &= "$" & _Exception.Message.Trim
                End While

                _MessageBottom = _MessageBottom.Trim.Replace(vbCrLf, "$")

                If _MessageTop.Length > 700 Then _MessageTop = _MessageTop.Substring(0, 700)

                Globals.ReportException("UnhandledException", _MessageBottom & " (" & strType & ") Closing=" & Globals.blnProgramClosing.ToString & " [env] " & GetRuntimeEnvironmentInfo(), _MessageTop, "")
            Catch
            End Try
        End Sub

        Private Function GetExceptionStackTrace(ex As Exception) As String
            Dim sb As New Text.StringBuilder()
            Dim current As Exception = ex
            Dim intDepth As Integer = 0

            Do While Not current Is Nothing
                If Not String.IsNullOrWhiteSpace(current.StackTrace) Then
                    If sb.Length > 0 Then sb.AppendLine()
                    If intDepth > 0 Then sb.AppendLine("[Inner stack " & intDepth.ToString & "]")
                    sb.AppendLine(current.StackTrace)
                End If

                current = current.InnerException
                intDepth += 1
            Loop

            Return sb.ToString()
        End Function

        Private Function GetRuntimeEnvironmentInfo() As String
            Dim sb As New Text.StringBuilder()

            Try
                sb.Append("OS=" & Environment.OSVersion.ToString())
                sb.Append("; Is64BitOS=" & Environment.Is64BitOperatingSystem.ToString())
                sb.Append("; Is64BitProcess=" & Environment.Is64BitProcess.ToString())
            Catch
            End Try

            Try
                Dim blnMono As Boolean = Not Type.GetType("Mono.Runtime") Is Nothing
                sb.Append("; MonoRuntime=" & blnMono.ToString())
            Catch ex As Exception
                sb.Append("; MonoRuntime=Unknown:" & ex.GetType().Name)
            End Try

            Try
                Dim blnWineRegistry As Boolean =
                    (Not Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Wine") Is Nothing) OrElse
                    (Not Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wine") Is Nothing)

                sb.Append("; WineRegistry=" & blnWineRegistry.ToString())
            Catch ex As Exception
                sb.Append("; WineRegistry=Unknown:" & ex.GetType().Name)
            End Try

            Try
                Using objSearcher As New Management.ManagementObjectSearcher("SELECT Manufacturer, Model, HypervisorPresent FROM Win32_ComputerSystem")
                    For Each objAny As Management.ManagementObject In objSearcher.Get()
                        Using objItem As Management.ManagementObject = objAny
                            Dim strManufacturer As String = SafeWmiString(objItem, "Manufacturer")
                            Dim strModel As String = SafeWmiString(objItem, "Model")
                            Dim strHypervisorPresent As String = SafeWmiString(objItem, "HypervisorPresent")

                            Dim strHardware As String = (strManufacturer & " " & strModel).ToLowerInvariant()
                            Dim blnVMHint As Boolean =
                                strHardware.Contains("vmware") OrElse
                                strHardware.Contains("virtualbox") OrElse
                                strHardware.Contains("qemu") OrElse
                                strHardware.Contains("kvm") OrElse
                                strHardware.Contains("xen") OrElse
                                strHardware.Contains("parallels") OrElse
                                strHardware.Contains("hyper-v") OrElse
                                strHardware.Contains("virtual machine") OrElse
                                strHardware.Contains("bochs") OrElse
                                strHardware.Contains("wine") OrElse
                                strHardware.Contains("codeweavers") OrElse
                                strHardware.Contains("crossover")

                            sb.Append("; Manufacturer=" & strManufacturer)
                            sb.Append("; Model=" & strModel)
                            sb.Append("; HypervisorPresent=" & strHypervisorPresent)
                            sb.Append("; VMHint=" & blnVMHint.ToString())
                            Exit For
                        End Using
                    Next
                End Using
            Catch ex As Exception
                sb.Append("; WMI=Unknown:" & ex.GetType().Name)
            End Try

            Return sb.ToString()
        End Function

        Private Function SafeWmiString(obj As Management.ManagementObject, strName As String) As String
            Try
                If obj Is Nothing OrElse obj(strName) Is Nothing Then Return ""
                Return obj(strName).ToString().Trim()
            Catch
                Return ""
            End Try
        End Function

        Private Function IsWinFormsDisplayPaintException(ex As Exception) As Boolean
            If ex Is Nothing Then Return False
            If Not TypeOf ex Is NullReferenceException Then Return False

            Dim strText As String = ex.ToString()

            Return strText.Contains("System.Windows.Forms.DisplayInformation.get_BitsPerPixel") AndAlso
                   strText.Contains("System.Windows.Forms.Control.PaintBackColor")
        End Function

        Private Function IsWinFormsDisposedTextBoxMouseUpException(ex As Exception) As Boolean
            If ex Is Nothing Then Return False
            If Not TypeOf ex Is ObjectDisposedException Then Return False

            Dim objDisposed As ObjectDisposedException = DirectCast(ex, ObjectDisposedException)
            If objDisposed.ObjectName <> "TextBox" Then Return False

            Dim strText As String = ex.ToString()
            Return strText.Contains("System.Windows.Forms.Control.PointToScreen") AndAlso
                   strText.Contains("System.Windows.Forms.TextBoxBase.OnMouseUp")
        End Function

        Private Function IgnoreWinFormsDisplayPaintException(ex As Exception) As Boolean

            Dim utcNow As DateTime = DateTime.UtcNow

            If dttFirstWinFormsDisplayPaintException = DateTime.MinValue OrElse
               utcNow.Subtract(dttFirstWinFormsDisplayPaintException).TotalSeconds > intWinFormsDisplayPaintExceptionWindowSeconds Then

                'start a fresh counting window...
                dttFirstWinFormsDisplayPaintException = utcNow
                intWinFormsDisplayPaintExceptionCount = 0
            End If

            intWinFormsDisplayPaintExceptionCount += 1

            If intWinFormsDisplayPaintExceptionCount <= intMaxWinFormsDisplayPaintExceptions Then
                'Ignore the first couple occurrences in a short time period.
                ReportWinFormsDisplayPaintException(ex, True)
                Return True
            End If

            ReportWinFormsDisplayPaintException(ex, False)

            Return False

        End Function

        Private Function IgnoreWinFormsDisposedTextBoxException(ex As Exception) As Boolean
            Dim utcNow As DateTime = DateTime.UtcNow

            If dttFirstWinFormsDisposedTextBoxException = DateTime.MinValue OrElse
               utcNow.Subtract(dttFirstWinFormsDisposedTextBoxException).TotalSeconds > intWinFormsDisposedTextBoxExceptionWindowSeconds Then

                dttFirstWinFormsDisposedTextBoxException = utcNow
                intWinFormsDisposedTextBoxExceptionCount = 0
            End If

            intWinFormsDisposedTextBoxExceptionCount += 1

            If intWinFormsDisposedTextBoxExceptionCount <= intMaxWinFormsDisposedTextBoxExceptions Then
                'Ignore the first couple occurrences in a short time period.
                Return True
            End If

            Return False

        End Function

        Private Sub ReportWinFormsDisplayPaintException(ex As Exception, blnIgnored As Boolean)
            Try
                Dim strMessageTop As String = ""

                If Not ex Is Nothing AndAlso Not ex.StackTrace Is Nothing Then
                    strMessageTop = ex.StackTrace.Replace(vbCrLf, "$").Replace("   at ", " ")
                End If

                strMessageTop = strMessageTop.Replace("System.Windows.Forms.", "SWF.").Trim
                If strMessageTop.Length > 700 Then strMessageTop = strMessageTop.Substring(0, 700)

                If Not blnIgnored Then
                    Globals.ReportException("WinFormsPaintException",
                                            "WinForms display paint exception. Ignored=" & blnIgnored.ToString & ", Count=" & intWinFormsDisplayPaintExceptionCount.ToString & ", Closing=" & Globals.blnProgramClosing.ToString,
                                            strMessageTop,
                                            "")
                End If
            Catch
            End Try
        End Sub

        Private Sub MyNetworkAvailabilityChanged(s As Object, e As Microsoft.VisualBasic.Devices.NetworkAvailableEventArgs) Handles Me.NetworkAvailabilityChanged
            Try
                If e.IsNetworkAvailable <> Globals.blnInternetAvailable AndAlso Not Globals.objMain Is Nothing Then
                    Globals.objMain.EventInternetState(e.IsNetworkAvailable)
                End If
            Catch
            End Try
        End Sub
    End Class

End Namespace
