Imports Word = Microsoft.Office.Interop.Word
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Net.Sockets

Module Module1
    Private port As Integer = 9874
    Private xlApp As Excel.Application
    Private oBook As Excel.Workbook
    Private wdApp As Word.Application
    Private processArray As System.Diagnostics.Process()
    Private wordP As System.Diagnostics.Process
    Private wdDoc As Word.Document
    Private pptApp As PowerPoint.Application
    Private pptPres As PowerPoint.Presentation
    Private Results As Object
    Private strPath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
    Private availableWidth As Integer
    Private availableHeight As Integer
    Private position As String
    Private instructionsSize As Integer
    Private currentWidth As Integer
    Private currentHeight As Integer
    Private closeOk As Object = False
    Private artifactName As String
    Private ProcessApplication As String
    Private hwndApp As IntPtr = Nothing
    Private Const WM_CLOSE As Integer = &H10
    Private Const WM_ENABLE As Integer = &HA
    Private Const WM_ACTIVATE As Integer = &H6
    Private Const WM_ACTIVATEAPP As Long = &H1C&
    Private Const WA_INACTIVE As Long = &H0&
    Private Const WA_ACTIVE As Long = &H1&
    Private Const WA_CLICKACTIVE As Long = &H2&
    Public Delegate Function EnumWindowProcess(ByVal Handle As IntPtr, ByVal Parameter As IntPtr) As Boolean
    Private Property CBTProcvar As Long


    Public Sub writeLog(ByVal strData As String)
        Dim logPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\Desktop Learning Locker\logs\logCL.log"
        Try
            'Escribe el log en un archivo 
            Dim objWriter As New System.IO.StreamWriter(logPath, True)
            objWriter.Write("Time: " & Now & " LOG: " & strData & vbCrLf)
            objWriter.Close()
        Catch ex As Exception
            'Manejo de errores escribiendo el log 
        End Try
    End Sub
    'SetForegroundWindow function assigns the screen focus
    Private Declare Function SetForegroundWindow Lib "user32" _
    ( _
        ByVal hWnd As IntPtr _
    ) As Integer

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" _
    ( _
        ByVal hwnd As IntPtr, _
        ByVal wMsg As IntPtr, _
        ByVal wParam As IntPtr, _
        ByVal lParam As IntPtr _
    ) As Long

    Public Declare Function GetWindow Lib "user32" _
     ( _
        ByVal hwnd As IntPtr, _
        ByVal wCmd As IntPtr _
    ) As Long

    Public Declare Function GetParent Lib "user32" _
    ( _
        ByVal hWnd As IntPtr _
    ) As IntPtr

    Public Declare Function IsWindow Lib "user32" _
    ( _
        ByVal hWnd As IntPtr _
    ) As Long

    Private Declare Function CloseWindow Lib "user32" _
    ( _
        ByVal Hwnd As IntPtr _
    ) As Boolean

    Private Declare Function GetDlgItem Lib "user32" _
    ( _
        ByVal hDlg As IntPtr, _
        ByVal nIDDlgItem As Integer _
    ) As IntPtr
    'This one allow for looking up the handles for all of the windows that own the current window
    Private Declare Function EnumChildWindows Lib "user32" _
    ( _
    ByVal WindowHandle As IntPtr, _
    ByVal Callback As EnumWindowProcess, _
    ByVal lParam As IntPtr _
    ) As Boolean

    'EnumWindows is used to search and fetch information about all windows on the system (including child windows).
    Public Declare Function EnumWindows Lib "user32" _
     ( _
        ByVal WindowHandle As IntPtr, _
        ByVal Callback As EnumWindowProcess, _
        ByVal lParam As IntPtr _
     ) As Boolean


    'GetClassName is the routine to call to enumerate just the windows that we are interested in (including child windows).
    Private Declare Auto Function GetClassName Lib "User32.dll" _
    ( _
        ByVal hwnd As IntPtr, _
        ByVal lpClassName As StringBuilder, _
        ByVal nMaxCount As IntPtr _
    ) As Long
    'GetWindowTextLength is used to get the caption of a control.
    Private Declare Auto Function GetWindowTextLength Lib "user32.dll" _
    ( _
        ByVal hWnd As IntPtr _
    ) As Integer

    Private Declare Auto Function GetWindowText Lib "User32.dll" _
    ( _
        ByVal hwnd As IntPtr, _
        ByVal lpString As StringBuilder, _
        ByVal cch As IntPtr _
    ) As Long

    <DllImport("user32.dll", SetLastError:=True)> _
    Private Function GetWindowThreadProcessId(hwnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    End Function

    Public Function GetChildWindows(ByVal ParentHandle As IntPtr) As IntPtr()

        Dim [Handles] As New List(Of IntPtr)
        Dim GCHandle As GCHandle = GCHandle.Alloc([Handles])

        Try
            EnumChildWindows(ParentHandle, AddressOf EnumWindow, GCHandle.ToIntPtr(GCHandle))
        Finally
            If GCHandle.IsAllocated Then
                GCHandle.Free()
            End If
        End Try

        Return [Handles].ToArray()
    End Function


    Private Function EnumWindow(ByVal Handle As IntPtr, ByVal Parameter As IntPtr) As Boolean


        Dim GCHandle As GCHandle = GCHandle.FromIntPtr(Parameter)
        Dim [Handles] As List(Of IntPtr) = DirectCast(GCHandle.Target, List(Of IntPtr))

        If [Handles] Is Nothing Then
            Throw New Exception("GCHandle Target could not be cast as List(Of IntPtr)")
        Else
            [Handles].Add(Handle)
            Return True
        End If
    End Function

    Private Function GetClassNameOfWindow(ByVal hwnd As IntPtr) As String
        Dim classname As String = ""
        Dim sb As StringBuilder = Nothing
        Try
            Dim bufsize As Integer = 1000
            sb = New StringBuilder("", bufsize + 5)
            GetClassName(hwnd, sb, bufsize + 2)
            If Not String.IsNullOrEmpty(sb.ToString()) AndAlso Not String.IsNullOrWhiteSpace(sb.ToString()) Then
                classname = sb.ToString()
            End If
        Catch ex As Exception
            classname = ex.Message
        Finally
            sb = Nothing
        End Try
        Return classname
    End Function
    Private Function GetCaptionOfWindow(ByVal hwnd As IntPtr) As String
        Dim caption As String = ""
        Dim sb As StringBuilder = Nothing
        Try
            Dim bufsize As Integer = GetWindowTextLength(hwnd)
            sb = New StringBuilder("", bufsize + 5)
            GetWindowText(hwnd, sb, bufsize + 2)
            If Not String.IsNullOrEmpty(sb.ToString()) AndAlso Not String.IsNullOrWhiteSpace(sb.ToString()) Then
                caption = sb.ToString()
            End If
        Catch ex As Exception
            caption = ex.Message
        Finally
            sb = Nothing
        End Try
        Return caption
    End Function


    ' Starts as client or server depending on whether or not there's an instance of the app running
    Public Sub Main()

        Dim filename As String = System.Diagnostics.Process.GetCurrentProcess.MainModule.ModuleName
        Dim ProcName As String = System.IO.Path.GetFileNameWithoutExtension(filename)
        Dim data As String = Nothing

        If System.Diagnostics.Process.GetProcessesByName(ProcName).Length > 1 Then

            Dim arguments() As String = Environment.GetCommandLineArgs()
            data = String.Join("<> ", arguments)
            writeLog("Start Client.")
            Client(data)
            writeLog("Finish client.")
        Else
            writeLog("Start Server.")
            Server(data)
        End If
    End Sub
    ' inicia un cliente en el cual se manda la información para el servidor
    Public Sub Client(ByRef arguments)

        Dim bytesReceived(1024) As Byte

        Dim ip As IPAddress = IPAddress.Loopback
        Dim endPoint As New IPEndPoint(ip, port)

        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        s.Connect(endPoint)

        Dim byteSend As Byte() = Encoding.UTF8.GetBytes(arguments & "<EOF>")
        Dim sent As Integer = s.Send(byteSend)
        Dim received As Integer = s.Receive(bytesReceived)

        Console.WriteLine("{0}", Encoding.ASCII.GetString(bytesReceived, 0, received))

        clientAction(arguments)

        s.Shutdown(System.Net.Sockets.SocketShutdown.Both)
        s.Close()
    End Sub

    ' Inicia un servidor que espera la comunicación por un cliente
    Public Sub Server(ByVal data As String)

        Dim bytes(1024) As Byte
        Dim ip As IPAddress = IPAddress.Loopback
        Dim endPoint As New IPEndPoint(ip, port)

        Dim listener As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        listener.Bind(endPoint)
        listener.Listen(10)

        Do
            Dim handler As Socket = listener.Accept()
            data = Nothing
            Results = Nothing
            While True
                bytes = New Byte(1024) {}
                Dim rec As Integer = handler.Receive(bytes)
                If rec = 0 Then
                    handler.Close()
                    Continue Do
                End If
                data += Encoding.UTF8.GetString(bytes, 0, rec)
                If data.IndexOf("<EOF>") > -1 Then
                    data = data.Replace("<EOF>", "")
                    Exit While
                End If

            End While

            action(data)

            If Results Like "" Then
                Results = "no results"
            End If

            Dim byteSend() As Byte = Encoding.ASCII.GetBytes(Results)
            handler.Send(byteSend)
            handler.Shutdown(System.Net.Sockets.SocketShutdown.Both)
            handler.Close()
        Loop

    End Sub


    Public Function clientAction(ByVal arguments)
        arguments = Split(arguments, "<> ")
        availableWidth = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width
        availableHeight = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height
        If arguments.Length > 1 Then
            If arguments(1) Like "activeWindow" Then
                activeWindow(arguments(2))
            End If
        End If
    End Function

    Public Function action(ByVal data) As Object
        Dim arguments() As String = Split(data, "<> ")
        ' Se obtiene el tamaño disponible en la pantalla
        If arguments.Length > 1 Then writeLog("   Start action: " & arguments(1))
        availableWidth = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width
        availableHeight = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height
        If arguments.Length > 1 Then
            If arguments(1) Like "save" Then
                'Guarda progreso 
                writeLog("   Init save: " & arguments(1))
                If arguments.Length = 5 Then
                    save(arguments(2), arguments(3), arguments(4))
                Else
                    save(arguments(2), Nothing, Nothing)
                End If
            ElseIf arguments(1) Like "open" Then
                'Abre la aplicación
                open(arguments(2), arguments(3), arguments(4), arguments(5), arguments(6))
            ElseIf arguments(1) Like "close" Then
                'Cierra la aplicación
                close(arguments(2), arguments(3))
            ElseIf arguments(1) Like "refreshWindow" Then
                'Actualiza el tamaño de la aplicación (abierta desde webLaunch) cuando se utiliza un monitor adicional
                refreshWindow(arguments(2), arguments(3), arguments(4), arguments(5), arguments(6))
            ElseIf arguments(1) Like "macro" Then
                'Ejecuta los macros definidos en Word, Excel o PowerPoint
                macro(arguments(2), arguments(3), arguments(5), arguments(4))

            ElseIf arguments(1) Like "exitApp" Then
                'Finaliza el programa de ConsoleLauncher.exe que se encarga de ver si hay ventanas abiertas de la aplicación que se desea finalizar
                exitApplication()
            ElseIf arguments(1) Like "checkDialogs" Then
                writeLog("   Init checkDialogs: " & arguments(1))
                checkDialogs(arguments(2), arguments(3))
            ElseIf arguments(1) Like "rescueArtifact" Then
                'Abre la aplicación
                open(arguments(2), arguments(3), arguments(4), arguments(5), arguments(6))
            End If
        End If

        writeLog("   Finish action.")
    End Function

    Public Sub exitApplication()
        Environment.Exit(0)
    End Sub
    Public Sub activeWindow(ByVal hwnd As Long)
        'Enfoca al frente la ventana del hwnd recibido
        If hwnd > 0 Then
            SetForegroundWindow(hwnd)
        End If
    End Sub

    Public Sub checkDialogs(ByVal hwnd As IntPtr, ByVal application As String)
        'Verifica los diálogos abiertos que se necesiten cerrar
        On Error Resume Next
        writeLog("      Start checkD: " & hwnd.ToString)
        Dim windowsControl() As String = {"bosa_sdm_XL9", "bosa_sdm_msword", "bosa_sdm_Mso96", "wndclass_desked_gsk", "NUIDialog"}
        Dim controlX As Integer = 1
        Dim warningDialogSwitcher As Boolean = False
        If hwnd.ToInt64() > 0 Then
            Dim parent As IntPtr = GetParent(hwnd)
            If application Like "Word" Then
                ProcessApplication = "WINWORD"
            ElseIf application Like "Excel" Then
                ProcessApplication = "EXCEL"
            ElseIf application Like "PowerPoint" Then
                ProcessApplication = "POWERPNT"
            End If
            'Search windows dialogs which could be related with the process. 
            'Sometimes Word read-only, save, and other kind of system dialogs could be located inside of the browser
            'windows and be handled by the application launching the invidual GUI
            Do While warningDialogSwitcher = False
                controlX = controlX + 1
                writeLog("      Cont: " & controlX.ToString)
                Threading.Thread.Sleep(1)
                SendMessage(hwnd, WM_ACTIVATE, 0, 0)
                Threading.Thread.Sleep(1)
                Dim arrHandles() As IntPtr = GetChildWindows(parent)
                Threading.Thread.Sleep(1)
                Dim warningCont As Integer = 0
                Dim ds As New List(Of IntPtr)
                Dim ws As New List(Of IntPtr)
                For Each childHwnd As IntPtr In arrHandles
                    Dim childText As String = GetCaptionOfWindow(childHwnd)
                    Dim childType As String = GetClassNameOfWindow(childHwnd)

                    Dim pid As Integer
                    GetWindowThreadProcessId(childHwnd, pid)


                    Dim p As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessById(pid)

                    Dim processName = p.ProcessName

                    'Check for Controls (Save as, read-only)
                    If windowsControl.Contains(childType) And processName Like ProcessApplication Then
                        ds.Add(childHwnd)
                        warningCont += 1
                    End If

                    'Check for dialogs type 32770 (Do you wanna save ?)
                    If String.Compare(childType, "#32770") = 0 And processName Like ProcessApplication Then
                        ws.Add(childHwnd)
                        warningCont += 1
                    End If
                Next


                For Each handle As IntPtr In ws
                    'This code send a Close message to the windows handler retrieved.
                    activeWindow(hwnd)
                    Threading.Thread.Sleep(1)
                    SendMessage(handle, WM_CLOSE, 0, 0)
                    Threading.Thread.Sleep(1)
                    SendMessage(hwnd, WM_ACTIVATE, 0, 0)
                    Threading.Thread.Sleep(1)
                    activeWindow(hwnd)
                    Threading.Thread.Sleep(500)
                Next

                For Each control As IntPtr In ds
                    activeWindow(hwnd)
                    Threading.Thread.Sleep(1)
                    SendMessage(control, WM_CLOSE, 0, 0)
                    Threading.Thread.Sleep(1)
                    SendMessage(hwnd, WM_ACTIVATE, 0, 0)
                    Threading.Thread.Sleep(1)
                    activeWindow(hwnd)

                    Threading.Thread.Sleep(1)
                Next


                If warningCont = 0 Then
                    warningDialogSwitcher = True

                End If

                If controlX >= 6 Then
                    'Overflow
                    writeLog("      Error: Overflow in checkD.")
                    Exit Do
                End If
            Loop
        Else
            'Window not available because it's ending without sending the hWnd
            writeLog("      Error: No Windows Controller.")
        End If
        writeLog("      Finish checkD.")
    End Sub


    Public Function save(ByVal applicationName As String, ByVal questions As String, ByRef scoring As String)
        ' guarda progreso del arterfacto
        On Error Resume Next

        If applicationName Like "Word" Then
            SaveWord(questions)
        ElseIf applicationName Like "Excel" Then
            SaveExcel(questions, scoring)
        ElseIf applicationName Like "PowerPoint" Then
            SavePowerPoint(questions, scoring)
        End If
    End Function

    Public Sub open(ByVal applicationName As String, ByVal documentName As String, ByVal newPosition As String, ByVal newInstructionsSize As String, ByVal reviewMode As Boolean)
        position = newPosition
        instructionsSize = newInstructionsSize
        ' abre el artefacto 
        If applicationName Like "Word" Then
            OpenWord(documentName, reviewMode)
        ElseIf applicationName Like "Excel" Then
            OpenExcel(documentName, "none", reviewMode)
        ElseIf applicationName Like "PowerPoint" Then
            OpenPowerPoint(documentName, reviewMode)
        End If
    End Sub

    Public Sub close(ByVal applicationName As String, ByVal flag As Boolean)
        ' cierra y limpia el proceso del artefacto 
        If applicationName Like "Word" Then
            CloseWord(flag)
        ElseIf applicationName Like "Excel" Then
            CloseExcel(flag)
        ElseIf applicationName Like "PowerPoint" Then
            ClosePowerPoint(flag)
        End If
    End Sub

    Private Sub showArtifact(ByVal applicationName As String, ByVal hwnd As IntPtr)
        ' acomoda la ventana del artefacto abierto y responde con su hwnd (para activeWindow y checkDialogs)
        refreshWindow(applicationName, position, instructionsSize, availableWidth, availableHeight)
        hwndApp = hwnd
        Results = hwndApp.ToString
        'Quita el botón de cerrar y enfoca la ventana; user32 solo existe en Windows
        On Error Resume Next
        UtiHWND.SetStyle(hwndApp)
        UtiHWND.SetActiveW(hwndApp)
    End Sub
    ' definen las acciones que se llevan a cabo por cada tipo de artefacto
#Region "Word"

    Public Function OpenWord(ByVal documentName As String, ByVal reviewMode As Boolean)
        'Abre el artefacto de Word; solo se cierra con close
        On Error GoTo caught

        If IsNothing(wdApp) Then
            wdApp = CreateObject("Word.Application")
            AddHandler wdApp.DocumentBeforeClose, AddressOf DocumentBeforeClose
            IsVBATrusted(wdApp.Version, "Word")
        End If
        closeOk = False
        wdDoc = wdApp.Documents.Open(documentName, ReadOnly:=reviewMode)
        artifactName = wdDoc.FullName
        wdApp.Visible = True
        showArtifact("Word", wdApp.ActiveWindow.Hwnd)
        Exit Function
caught:
        Results = """error"":""error"""
    End Function

    Public Function SaveWord(ByRef questions As String)
        'guarda progreso del artefacto de Word
        On Error GoTo caught

        checkDialogs(hwndApp, "Word")

        Threading.Thread.Sleep(1)
        Dim jsonString = "{"
        Dim units = questions
        units = Replace(units, "{", "")
        units = Replace(units, "}", "")
        Dim pieces = units.Split(",")
        Dim pieceList As List(Of String) = pieces.ToList()
        Dim count = 1

        For Each piece In pieceList
            jsonString = jsonString & """" & piece & """:""" & wdApp.Run(piece) & """"
            If count < pieceList.Count Then
                jsonString += ","
            End If
            count += 1
        Next

        jsonString = jsonString & "}"

        wdApp.DisplayAlerts = Word.WdAlertLevel.wdAlertsNone
        wdApp.ActiveDocument.Save()
        wdApp.DisplayAlerts = Word.WdAlertLevel.wdAlertsAll
        Results = jsonString
        Exit Function
caught:
        Results = """error"":""error"""
        Exit Function
    End Function

    Public Function CloseWord(ByVal flag As Boolean)
        'Cierra el artefacto de Word y manda el mensaje de quit
        On Error Resume Next

        If Not IsNothing(wdApp) Then
            wdApp.DisplayAlerts = Word.WdAlertLevel.wdAlertsNone
            wdApp.ActiveDocument.Saved = True

            closeOk = True
            wdDoc.Close()
            NAR(wdDoc)

            wdApp.DisplayAlerts = Word.WdAlertLevel.wdAlertsAll
            wdApp.Visible = False

            If flag Like True Then
                wdApp.Quit()
                NAR(wdApp)
                wdApp = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
            End If

        End If
    End Function

    Private Sub DocumentBeforeClose(ByVal doc As Word.Document, ByRef Cancel As Boolean)
        'Activa la bandera de closeOk para indicar que ya se llego a un punto de cierre
        If closeOk = False And doc.FullName = artifactName Then Cancel = True
    End Sub

#End Region

#Region "Excel"
    Public Function OpenExcel(ByVal documentName As String, ByVal scoring As String, ByVal reviewMode As Boolean)
        'Abre la hoja de cálculo; el scoring ("none") se abre hasta save o macro
        On Error GoTo caught

        If IsNothing(xlApp) Then
            xlApp = CreateObject("Excel.Application")
            AddHandler xlApp.WorkbookBeforeClose, AddressOf BeforeBookClose
            IsVBATrusted(xlApp.Version, "Excel")
        End If
        closeOk = False
        oBook = xlApp.Workbooks.Open(documentName, ReadOnly:=reviewMode)
        artifactName = oBook.FullName
        xlApp.Visible = True
        showArtifact("Excel", xlApp.Hwnd)
        Exit Function
caught:
        Results = """error"":""error"""
    End Function

    Private Sub BeforeBookClose(ByVal Wb As Excel.Workbook, ByRef Cancel As Boolean)
        'Activa la bandera de closeOk para indicar que ya se llego a un punto de cierre
        If closeOk = False And Wb.FullName = artifactName Then Cancel = True
    End Sub

    Public Function SaveExcel(ByRef questions As String, ByRef scoring As String)
        'Guarda el progreso en la hoja de cálculo de Excel
        On Error GoTo caught

        checkDialogs(xlApp.Hwnd, "Excel")
        Threading.Thread.Sleep(1)
        xlApp.DisplayAlerts = False

saveWorkbook:
        xlApp.ActiveWorkbook.Save()

        Dim jsonString = "{"
        Dim units = questions
        units = Replace(units, "{", "")
        units = Replace(units, "}", "")
        Dim pieces = units.Split(",")
        Dim pieceList As List(Of String) = pieces.ToList()
        Dim count = 1
        Dim scoringBook As Excel.Workbook = xlApp.Workbooks.Open(scoring)
        For Each piece In pieceList
            jsonString = jsonString & """" & piece & """:""" & xlApp.Run(piece) & """"
            If count < pieceList.Count Then
                jsonString += ","
            End If
            count += 1
        Next
        jsonString = jsonString & "}"

        scoringBook.Close()
        NAR(scoringBook)
        xlApp.DisplayAlerts = True
        Results = jsonString
        Exit Function
caught:
        If Err.Number = 1004 And IsNothing(scoringBook) Then
            GoTo saveWorkbook
        End If
        Results = """error"":""error"""
        If Not IsNothing(scoringBook) Then scoringBook.Close()
        xlApp.DisplayAlerts = True
        Exit Function
    End Function

    Public Function CloseExcel(ByVal flag As Boolean)
        'Cierra la hoja de cálculo de Excel y manda el quit del proceso en el registro
        On Error Resume Next
        If Not IsNothing(xlApp) Then
            xlApp.DisplayAlerts = False
            closeOk = True

            oBook.Close()
            NAR(oBook)
            xlApp.DisplayAlerts = True
            xlApp.Visible = False

            If flag Like True Then
                xlApp.Quit()
                NAR(xlApp)
                xlApp = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
            End If

        End If
    End Function

#End Region

#Region "PowerPoint"
    Public Function OpenPowerPoint(ByVal documentName As String, ByVal reviewMode As Boolean)
        'Abre la presentación de PowerPoint; solo se cierra con close
        On Error GoTo caught

        If IsNothing(pptApp) Then
            pptApp = CreateObject("PowerPoint.Application")
            AddHandler pptApp.PresentationBeforeClose, AddressOf BeforePresentationClose
            IsVBATrusted(pptApp.Version, "PowerPoint")
        End If
        closeOk = False
        pptPres = pptApp.Presentations.Open(documentName, ReadOnly:=reviewMode)
        artifactName = pptPres.FullName
        pptApp.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
        showArtifact("PowerPoint", pptApp.HWND)
        Exit Function
caught:
        Results = """error"":""error"""
    End Function

    Public Function SavePowerPoint(ByRef questions As String, ByRef scoring As String)
        'Guarda el progreso en Power Point
        On Error GoTo caught

        checkDialogs(hwndApp, "PowerPoint")
        Threading.Thread.Sleep(1)

        pptApp.DisplayAlerts = PowerPoint.PpAlertLevel.ppAlertsNone
        pptApp.Visible = Microsoft.Office.Core.MsoTriState.msoTrue

        Dim jsonString = "{"
        Dim units = questions
        units = Replace(units, "{", "")
        units = Replace(units, "}", "")
        Dim pieces = units.Split(",")
        Dim pieceList As List(Of String) = pieces.ToList()
        Dim count = 1

        Dim ppaddin = pptApp.AddIns.Add(scoring)


        ppaddin.Loaded = Microsoft.Office.Core.MsoTriState.msoTrue

        For Each piece In pieceList
            jsonString = jsonString & """" & piece & """:""" & pptApp.Run(piece) & """"
            If count < pieceList.Count Then
                jsonString += ","
            End If
            count += 1
        Next

        jsonString = jsonString & "}"
        pptApp.AddIns.Remove(scoring)
        pptApp.ActivePresentation.Save()

        pptApp.DisplayAlerts = PowerPoint.PpAlertLevel.ppAlertsAll
        NAR(ppaddin)
        Results = jsonString
        Exit Function
caught:
        Results = """error"":""error"""
    End Function

    Public Function ClosePowerPoint(ByVal flag As Boolean)
        'Cierra el proceso de PowerPoint y envia el quit al proceso en el registro
        On Error Resume Next

        If Not IsNothing(pptApp) Then
            pptApp.DisplayAlerts = PowerPoint.PpAlertLevel.ppAlertsNone
            closeOk = True

            pptPres.Close()
            NAR(pptPres)

            pptApp.DisplayAlerts = PowerPoint.PpAlertLevel.ppAlertsAll

            If flag Like True Then
                pptApp.Quit()
                NAR(pptApp)
                pptApp = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
            End If
        End If
    End Function

    Private Sub BeforePresentationClose(ByVal PP As PowerPoint.Presentation, ByRef Cancel As Boolean)
        'Activa la bandera de closeOk para indicar que ya se llego a un punto de cierre
        If closeOk = False And PP.FullName = artifactName Then Cancel = True
    End Sub

#End Region
    Public Function macro(ByVal applicationName As String, ByVal macroName As String, ByRef scoring As String, ByRef parameter As String)
        ' Ejecuta la macro dentro de un artefacto (Word, Excel o PowerPoint). El artifact se abre y se cierra de inmediato porque no es 
        ' necesaria la aplicación. 
        On Error Resume Next
        If applicationName Like "Word" Then
            If parameter = "undefined" Then
                wdApp.Run(macroName)
            Else
                wdApp.Run(macroName, parameter)
            End If
        ElseIf applicationName Like "Excel" Then
            Dim scoringBook As Excel.Workbook = xlApp.Workbooks.Open(scoring)

            If parameter = "undefined" Then
                xlApp.Run(macroName)
            Else
                xlApp.Run(macroName, parameter)
            End If
            scoringBook.Close()
        ElseIf applicationName Like "PowerPoint" Then
            Dim ppaddin As PowerPoint.AddIn = pptApp.AddIns.Add(scoring)

            ppaddin.Loaded = Microsoft.Office.Core.MsoTriState.msoTrue
            If parameter = "undefined" Then
                pptApp.Run(macroName)
            Else
                pptApp.Run(macroName, parameter)
            End If
            pptApp.AddIns.Remove(scoring)
        End If
    End Function
    ' refresca el tamaño y posición de los artefactos 
    Public Function refreshWindow(ByVal applicationName As String, ByVal position As String, ByVal instructionsSize As Integer, ByVal availableWidthPar As Integer, ByVal availableHeightPar As Integer)
        'Actualiza el tamaño de la ventana de Word, PowerPoint o Excel considerando que sean abiertas desde Desktoplearning.html (webLaunch)
        On Error Resume Next
        'In case that width and height parameters come null from python's launch call, they are assigned the hardcoded values but they cannot be 1
        If Not (availableHeightPar Like 1) Then
            availableHeight = availableHeightPar
        End If

        If Not (availableWidthPar Like 1) Then
            availableWidth = availableWidthPar
        End If

        Dim aw As Object
        If applicationName Like "Word" Then
            aw = wdApp
            If position Like "-1" Then
            Else
                wdApp.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateNormal
            End If
        ElseIf applicationName Like "Excel" Then
            aw = xlApp
            xlApp.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlNormal

        ElseIf applicationName Like "PowerPoint" Then
            aw = pptApp
            pptApp.WindowState = PowerPoint.PpWindowState.ppWindowNormal
        End If

        aw.Top = 10000
        If position Like "1" Then
            'left
            aw.Left = 0
            aw.Top = 0
            currentWidth = (availableWidth * 72) / 96
            currentHeight = ((availableHeight - instructionsSize) * 72) / 96

            aw.Width = currentWidth
            aw.Height = currentHeight

        ElseIf position Like "2" Then
            'right
            aw.Left = ((instructionsSize * 72) / 96)
            aw.Top = 0

            currentWidth = ((availableWidth - instructionsSize) * 72) / 96
            currentHeight = ((availableHeight) * 72) / 96

            aw.Width = currentWidth
            aw.Height = currentHeight

        ElseIf position Like "3" Then
            'top
            aw.Left = 0
            aw.Top = 0

            currentWidth = ((availableWidth - instructionsSize) * 72) / 96
            currentHeight = ((availableHeight) * 72) / 96

            aw.Width = currentWidth
            aw.Height = currentHeight

        ElseIf position Like "4" Then
            'bottom
            aw.Left = 0
            aw.Top = ((instructionsSize * 72) / 96)

            currentWidth = ((availableWidth) * 72) / 96
            currentHeight = ((availableHeight - instructionsSize) * 72) / 96

            aw.Width = currentWidth
            aw.Height = currentHeight

        ElseIf position Like "5" Then
            'full
            aw.Left = 0
            aw.Top = 0

            currentWidth = ((availableWidth) * 72) / 96
            currentHeight = ((availableHeight) * 72) / 96

            aw.Width = currentWidth
            aw.Height = currentHeight

        ElseIf position Like "-1" Then
            'hidden
            aw.Left = 0
            aw.Top = 0

            aw.Width = currentWidth
            aw.Height = currentHeight

        Else
            'If window isn't opened with 1,2,3,4,5 or -1 posisitions, default window configuration makes it maximized on the screen
            aw.Left = 0
            aw.Top = 0

            currentWidth = ((availableWidth) * 72) / 96
            currentHeight = ((availableHeight - instructionsSize) * 72) / 96

            aw.Width = currentWidth
            aw.Height = currentHeight
        End If

    End Function
    Public Function IsVBATrusted(ByVal version As String, ByVal application As String) As Boolean
        'This function checks if it is enabled the fact of macros on office applications
        Dim WSH As Object
        Dim RegKey As String


        RegKey = "HKEY_CURRENT_USER\Software\Microsoft\Office\" & version & "\" & application & "\Security\AccessVBOM"
        WSH = CreateObject("WScript.Shell")
        IsVBATrusted = WSH.RegRead(RegKey)

        'If access isn't trusted, set the key to 1 (that's the value to have the check box set 
        'on the Trust Center Macro Settings)
        If IsVBATrusted Like "False" Then
            WSH.RegWrite(RegKey, 1, "REG_DWORD")
        End If

        WSH = Nothing
    End Function


    Private Sub NAR(ByVal o As Object)
        Try
            While (System.Runtime.InteropServices.Marshal.ReleaseComObject(o) > 0)
            End While
        Catch
        Finally
            o = Nothing
        End Try
    End Sub


End Module
