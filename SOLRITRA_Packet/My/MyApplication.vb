Option Compare Text

Imports System.Management
Imports Microsoft.Win32

Namespace My
    Partial Friend Class MyApplication

        ''' <summary>
        ''' Installs crash handlers at startup and sends each unhandled exception into logging and
        ''' reporting, whether it comes from the Windows Forms message loop, another thread or an
        ''' unobserved task. Thread-abort exceptions are dropped at every entry point. A narrow
        ''' family of Windows Forms display-paint NullReferenceExceptions is tolerated up to a rate
        ''' limit, which the fields below track. Any other exception is appended to the
        ''' unhandled-exceptions log and condensed into a short message and stack with
        ''' runtime-environment details. It is then passed to Globals.ReportException and the
        ''' process ends, while unobserved task faults are only marked observed.
        ''' </summary>
        Private dttFirstWinFormsDisplayPaintException As DateTime = DateTime.MinValue
        ''' <summary>
        ''' The first-fault time and the count form a fixed window: the first tolerated paint fault
        ''' opens a 60-second window, and within it at most 10 are swallowed. MinValue means no
        ''' window has been opened yet.
        ''' </summary>
        Private intWinFormsDisplayPaintExceptionCount As Integer = 0
        Private Const intMaxWinFormsDisplayPaintExceptions As Integer = 10
        Private Const intWinFormsDisplayPaintExceptionWindowSeconds As Integer = 60

        ''' <summary>
        ''' These two handlers are added once and cover exceptions that the framework's own
        ''' UnhandledException event for the main message loop does not receive.
        ''' </summary>
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As ApplicationServices.StartupEventArgs) Handles Me.Startup

            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnDomainUnhandled
            AddHandler Threading.Tasks.TaskScheduler.UnobservedTaskException, AddressOf OnUnobservedTask

        End Sub

        ''' <summary>
        ''' Setting ExitApplication to False keeps the application running for the skipped cases.
        ''' Any other exception is logged, reported and shown when interactive, then End stops the
        ''' process at once.
        ''' </summary>
        Private Sub MyUnhandledException(s As Object, e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException

            If Globals.IsThreadAbortException(e.Exception) Then
                ' Transient cancellation from background thread shutdown; do not report to the user or tracker.
                e.ExitApplication = False
                Exit Sub
            End If

            ' IsWinFormsDisplayPaintException is checked first, so the rate-limit counter only
            ' advances for matching faults. The 11th match inside one window falls through and is
            ' logged as fatal.
            If IsWinFormsDisplayPaintException(e.Exception) AndAlso IgnoreWinFormsDisplayPaintException(e.Exception) Then
                e.ExitApplication = False
                Exit Sub
            End If

            ' This short entry is written before ReportUnhandledException appends its own fuller
            ' entry for the same exception, so one fault yields two log records.
            Dim strMsg As String = Globals.TimestampEx() & "SOLRITRA Packet [" & Globals.strProductVersion & "] " & s.ToString() & ": " & vbCrLf & e.Exception.Message & vbCrLf & e.Exception.StackTrace & vbCrLf & Convert.ToString(e.Exception.TargetSite) & vbCrLf & vbCrLf
            Try
                My.Computer.FileSystem.WriteAllText(Globals.strLogDirectory & "Unhandled Exceptions.log", strMsg, True)
            Catch
            End Try

            ReportUnhandledException(s, e.Exception, "MyUnhandledException")

            ' The dialog is skipped when no user session can dismiss it, so a non-interactive run
            ' is not left blocked before End.
            If blnUserInteractive Then
                MsgBox(strMsg, MsgBoxStyle.Critical)
            End If
            End

        End Sub

        Private Sub OnDomainUnhandled(s As Object, e As UnhandledExceptionEventArgs)

            ' TryCast yields Nothing when the thrown object is not an Exception.
            Dim objException As Exception = TryCast(e.ExceptionObject, Exception)
            If Globals.IsThreadAbortException(objException) Then
                ' Transient cancellation from background thread shutdown; do not report to the user or tracker.
                Exit Sub
            End If

            ReportUnhandledException(s, objException, "OnDomainUnhandled")
            End

        End Sub

        ''' <summary>
        ''' Marking the exception observed stops the runtime's unobserved-task policy from
        ''' escalating it; these faults are neither logged nor reported.
        ''' </summary>
        Private Sub OnUnobservedTask(s As Object, e As Threading.Tasks.UnobservedTaskExceptionEventArgs)

            ' Prevent abnormal process termination for unobserved task faults.
            If Not e Is Nothing Then
                e.SetObserved()
            End If

        End Sub

        ''' <summary>
        ''' Everything after the abort check sits in a Try with an empty Catch, so a failure while
        ''' reporting never escapes a crash handler. The log write has its own inner Try, so a
        ''' failed write still lets the report go out.
        ''' </summary>
        Private Sub ReportUnhandledException(s As Object, e As Exception, strType As String)

            If Globals.IsThreadAbortException(e) Then
                ' Transient cancellation from background thread shutdown; do not report to the user or tracker.
                Exit Sub
            End If

            Dim strPrefix As String = "SOLRITRA_Packet."

            Try
                Dim strMsg As String = Globals.TimestampEx() & " (" & strType & ") " & s.ToString() & ": " & vbCrLf & Convert.ToString(e) & vbCrLf & If(e Is Nothing, "", Convert.ToString(e.TargetSite)) & vbCrLf
                Try
                    My.Computer.FileSystem.WriteAllText(Globals.strLogDirectory & "Unhandled Exceptions.log", strMsg, True)
                Catch
                End Try

                Dim strStackTrace As String = ""
                Dim strRawStackTrace As String = GetExceptionStackTrace(e)
                ' For example, "   at SOLRITRA_Packet.Main.Send(String s)" becomes "
                ' SOLRITRA_Packet.Main.Send(String s)" here, and after the steps below it becomes
                ' "RP.Main.Send".
                If strRawStackTrace <> "" Then strStackTrace = strRawStackTrace.Replace(vbCrLf, "$").Replace("   at ", " ")

                ' Each pass cuts the first parenthesised span, which removes parameter lists. The
                ' loop stops on an unmatched "(" or after 100 passes, so very long traces may keep
                ' later lists.
                Dim loopCount As Integer = 1
                Do
                    Dim startIndex As Integer = strStackTrace.IndexOf("("c)
                    If startIndex < 0 Then Exit Do

                    Dim endIndex As Integer = strStackTrace.IndexOf(")"c, startIndex)
                    If endIndex < 0 Then Exit Do

                    strStackTrace = strStackTrace.Substring(0, startIndex) & strStackTrace.Substring(endIndex + 1)
                    loopCount = loopCount + 1
                Loop While loopCount <= 100
                ' A single Replace only halves runs of spaces, so longer runs can still leave
                ' double spaces.
                strStackTrace = strStackTrace.Replace("  ", " ").Trim()

                Dim prefixStart As Integer = strStackTrace.IndexOf(strPrefix)
                ' The test is greater than zero, so a trace that starts with the prefix or lacks
                ' it is kept whole; otherwise framework frames before the first application frame
                ' are dropped.
                If prefixStart > 0 Then strStackTrace = strStackTrace.Substring(prefixStart)
                strStackTrace = strStackTrace.Replace(strPrefix, "RP.").Replace("System.Windows.Forms.", "SWF.")

                ' The messages of the inner exceptions are joined with "$", the same separator
                ' used for stack lines, and blank inner messages are skipped.
                Dim objEx As Exception = e
                Dim strMessage As String = If(objEx Is Nothing, "", objEx.Message.Trim())
                Do Until objEx Is Nothing OrElse IsNothing(objEx.InnerException)
                    objEx = objEx.InnerException
                    If Not String.IsNullOrWhiteSpace(objEx.Message) Then strMessage = strMessage & "$" & objEx.Message.Trim()
                Loop
                strMessage = strMessage.Trim().Replace(vbCrLf, "$")

                ' The 700-character cap is applied after shortening, so more frames fit into the
                ' report.
                If strStackTrace.Length > 700 Then strStackTrace = strStackTrace.Substring(0, 700)
                Globals.ReportException(True, "UnhandledException", strMessage & " (" & strType & ") [env] " & GetRuntimeEnvironmentInfo(), strStackTrace, "")
                Globals.CloseSysLog(5)
            Catch
            End Try

        End Sub

        ''' <summary>
        ''' Walks the inner-exception chain from the outermost exception and labels each deeper
        ''' trace with its depth. Levels without a trace are skipped but still counted, so the
        ''' labels can jump, for example from none to "[Inner stack 2]".
        ''' </summary>
        Private Function GetExceptionStackTrace(ex As Exception) As String

            Dim sb As New System.Text.StringBuilder()
            Dim objEx As Exception = ex
            Dim intLevel As Integer = 0

            Do While Not objEx Is Nothing
                If Not String.IsNullOrWhiteSpace(objEx.StackTrace) Then
                    If sb.Length > 0 Then sb.AppendLine()
                    If intLevel > 0 Then sb.AppendLine("[Inner stack " & intLevel.ToString() & "]")
                    sb.AppendLine(objEx.StackTrace)
                End If

                objEx = objEx.InnerException
                intLevel = intLevel + 1
            Loop

            Return sb.ToString()

        End Function

        ''' <summary>
        ''' Builds "; "-separated key=value pairs. Each probe has its own Try, so one failing probe
        ''' never hides the others, and a failure is recorded as Unknown: followed by the exception
        ''' type name.
        ''' </summary>
        Private Function GetRuntimeEnvironmentInfo() As String

            Dim sb As New System.Text.StringBuilder()

            Try
                sb.Append("OS=" & Environment.OSVersion.ToString())
                sb.Append("; Is64BitOS=" & Environment.Is64BitOperatingSystem.ToString())
                sb.Append("; Is64BitProcess=" & Environment.Is64BitProcess.ToString())
            Catch
            End Try

            Try
                ' The type resolves only when running on the Mono runtime, so a non-Nothing result
                ' marks Mono.
                Dim blnMono As Boolean = (Type.GetType("Mono.Runtime") IsNot Nothing)
                sb.Append("; MonoRuntime=" & blnMono.ToString())
            Catch ex2 As Exception
                sb.Append("; MonoRuntime=Unknown:" & ex2.GetType().Name)
            End Try

            Try
                ' Either the current-user or the machine Wine key counts as a hit.
                Dim blnWine As Boolean = (Registry.CurrentUser.OpenSubKey("Software\Wine") IsNot Nothing) _
                                         OrElse (Registry.LocalMachine.OpenSubKey("Software\Wine") IsNot Nothing)
                sb.Append("; WineRegistry=" & blnWine.ToString())
            Catch ex2 As Exception
                sb.Append("; WineRegistry=Unknown:" & ex2.GetType().Name)
            End Try

            Try
                ' Only the first result row is used. VMHint is a substring match on the lowercased
                ' manufacturer and model: for example, "X" plus "Virtual Machine" gives "x virtual
                ' machine", which matches "virtual machine" and gives True.
                Using searcher As New ManagementObjectSearcher("SELECT Manufacturer, Model, HypervisorPresent FROM Win32_ComputerSystem")
                    For Each objCS As ManagementObject In searcher.Get()
                        Dim strManufacturer As String = SafeWmiString(objCS, "Manufacturer")
                        Dim strModel As String = SafeWmiString(objCS, "Model")
                        Dim strHypervisorPresent As String = SafeWmiString(objCS, "HypervisorPresent")
                        Dim strCombined As String = (strManufacturer & " " & strModel).ToLowerInvariant()

                        Dim blnVirtualized As Boolean = (strCombined.Contains("vmware") _
                                                         OrElse strCombined.Contains("virtualbox") _
                                                         OrElse strCombined.Contains("qemu") _
                                                         OrElse strCombined.Contains("kvm") _
                                                         OrElse strCombined.Contains("xen") _
                                                         OrElse strCombined.Contains("parallels") _
                                                         OrElse strCombined.Contains("hyper-v") _
                                                         OrElse strCombined.Contains("virtual machine") _
                                                         OrElse strCombined.Contains("bochs") _
                                                         OrElse strCombined.Contains("wine") _
                                                         OrElse strCombined.Contains("codeweavers") _
                                                         OrElse strCombined.Contains("crossover"))

                        sb.Append("; Manufacturer=" & strManufacturer)
                        sb.Append("; Model=" & strModel)
                        sb.Append("; HypervisorPresent=" & strHypervisorPresent)
                        sb.Append("; VMHint=" & blnVirtualized.ToString())
                        Exit For
                    Next
                End Using
            Catch ex2 As Exception
                sb.Append("; WMI=Unknown:" & ex2.GetType().Name)
            End Try

            Return sb.ToString()

        End Function

        ''' <summary>
        ''' Returns "" for a missing object, a null property or any lookup error, so the environment
        ''' probe never has to check these itself.
        ''' </summary>
        Private Function SafeWmiString(obj As ManagementObject, strName As String) As String

            Try
                If obj Is Nothing OrElse obj(strName) Is Nothing Then Return ""
                Return obj(strName).ToString().Trim()
            Catch
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' Matches only a NullReferenceException whose full text contains the get_BitsPerPixel
        ''' frame together with either PaintBackColor, or both get_LowResolution and
        ''' OnRenderToolStripBackground. ToString is used so that inner exceptions are searched as
        ''' well.
        ''' </summary>
        Private Function IsWinFormsDisplayPaintException(ex As Exception) As Boolean

            If ex Is Nothing Then Return False
            If Not TypeOf ex Is NullReferenceException Then Return False

            Dim strError As String = ex.ToString()
            If Not strError.Contains("System.Windows.Forms.DisplayInformation.get_BitsPerPixel") Then Return False

            Return strError.Contains("System.Windows.Forms.Control.PaintBackColor") _
                OrElse (strError.Contains("System.Windows.Forms.DisplayInformation.get_LowResolution") _
                        AndAlso strError.Contains("System.Windows.Forms.ToolStripProfessionalRenderer.OnRenderToolStripBackground"))

        End Function

        ''' <summary>
        ''' The window is fixed, not sliding. With faults at 0s, 10s and so on, the 11th within 60
        ''' seconds of the first returns False. The first fault more than 60 seconds after the
        ''' window opened resets the count to 1. UtcNow keeps local clock changes from shifting the
        ''' window.
        ''' </summary>
        Private Function IgnoreWinFormsDisplayPaintException(ex As Exception) As Boolean

            Dim dttNow As DateTime = DateTime.UtcNow

            If dttFirstWinFormsDisplayPaintException = DateTime.MinValue _
                OrElse dttNow.Subtract(dttFirstWinFormsDisplayPaintException).TotalSeconds > intWinFormsDisplayPaintExceptionWindowSeconds Then
                dttFirstWinFormsDisplayPaintException = dttNow
                intWinFormsDisplayPaintExceptionCount = 0
            End If

            intWinFormsDisplayPaintExceptionCount += 1

            Return intWinFormsDisplayPaintExceptionCount <= intMaxWinFormsDisplayPaintExceptions

        End Function

    End Class
End Namespace
