' Builds a diagnostic report of the local machine and of the automation system reached through the
' imported automation interfaces, shows it in txtInfo and offers to save it as info.txt in the
' program's folder. The constructor hooks assembly resolution, shows the window and then runs
' RunInfos synchronously on the UI thread. RunInfos writes machine, network and OS details and one
' row per listed DLL through WriteFileInfo, then calls RunSystem for aspect counts and per-service
' directory checks. Every part of the report goes through WriteInfo into the shared sInfo buffer,
' which reaches the text box only after RunSystem returns. DoLog then writes the text box contents
' to disk.
Imports System.Net.NetworkInformation
Imports System.IO
Imports System.Reflection
Imports System.IO.File
Imports System.Management
Imports System.Windows
Imports Afw.Interop.ABBObjectAutomationInterfaces

Class MainWindow
    ''' <summary>
    ''' Report buffer that only WriteInfo appends to. It starts as Nothing, which VB string
    ''' concatenation treats as empty, so the first WriteInfo needs no setup.
    ''' </summary>
    Dim sInfo As String
    Dim sAppPath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).Replace("file:\", "")

    Sub New()

        ' The handler is registered before InitializeComponent so that assemblies the runtime
        ' cannot find while the window loads already go through the GAC folder search in
        ' AssemblyResolve.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolve

        ' Initialisieren Sie dieses Element, nachdem der InitializeComponent()-Aufruf abgeschlossen ist.
        InitializeComponent()
        Me.Show()
        ' Pumps pending window messages so the newly shown window can paint before RunInfos
        ' occupies the UI thread until the report is finished.
        System.Windows.Forms.Application.DoEvents()
        RunInfos()
    End Sub

    ''' <summary>
    ''' Produces the whole report in a fixed order: machine and network data, OS checks, DLL rows,
    ''' then RunSystem. Only after that is sInfo copied into txtInfo, and then the user is asked
    ''' whether to save it.
    ''' </summary>
    Private Sub RunInfos()
        Dim nic As NetworkInterface = Nothing
        Dim sMACAddress, sMajor, sMinor As String
        sMACAddress = ""

        ' Header block naming the sections that follow. It is written as plain text and does not
        ' depend on any data.
        WriteInfo("System Info")
        WriteInfo("----------------------------------------------------------------------------------")
        WriteInfo("Computername")
        WriteInfo("----------------------------------------------------------------------------------")
        WriteInfo("MAC - Address")
        WriteInfo("----------------------------------------------------------------------------------")
        WriteInfo("Operating system")
        WriteInfo("----------------------------------------------------------------------------------")
        WriteInfo("Service Pack")
        WriteInfo("----------------------------------------------------------------------------------")
        WriteInfo(".Net Version")

        WriteInfo("Computer: " & Environment.MachineName)

        WriteInfo("")

        ' Interfaces whose physical address renders as an empty string, such as loopback, are
        ' skipped. The others print as unseparated hex digits, for example "001122AABBCC",
        ' followed by the interface name and description.
        For Each nic In NetworkInterface.GetAllNetworkInterfaces
            sMACAddress = nic.GetPhysicalAddress.ToString
            If sMACAddress <> "" Then
                WriteInfo("MAC: " & sMACAddress)
                WriteInfo("Name: " & nic.Name)
                WriteInfo("Desc: " & nic.Description)
                WriteInfo("")
            End If
        Next
        nic = Nothing

        Dim query As ManagementObjectSearcher

        ' The "?" fallback only keeps the later Contains calls from failing when the full OS name
        ' is unavailable.
        Dim sWindowsVersion As String = My.Computer.Info.OSFullName
        If sWindowsVersion Is Nothing Then sWindowsVersion = "?"
        ' Major and minor are Integers stored as Strings. For example, version 6.1 gives "6" and
        ' "1", and the branches below compare them as strings.
        sMajor = System.Environment.OSVersion.Version.Major
        sMinor = System.Environment.OSVersion.Version.Minor
        WriteInfo("")
        WriteInfo(My.Computer.Info.OSFullName)
        WriteInfo(My.Computer.Info.OSVersion)
        WriteInfo(System.Environment.OSVersion.ServicePack)
        WriteInfo(".NET Version " & System.Environment.Version.ToString())

        ' Branches are tested in order, so the two named-edition checks must stay ahead of the
        ' generic branches. Windows 7 reports 6.1.
        If (sMajor = "6") And _
            (sMinor = "1") And _
            sWindowsVersion.Contains("Windows 7") Then

            WriteInfo("Hotfix Q2552896 installed")

        ElseIf (sMajor = "6") And _
            (sMinor = "0") And _
            sWindowsVersion.Contains("Windows Server 2008") Then
            WriteInfo("Hotfix Q2552896 installed")

        ElseIf (sMajor = "6") And _
            (sMinor = "0") Then
            WriteInfo("Service Pack installed")
        ElseIf CDbl(sMajor) >= 6.0 Then
            ' Lists, from root\CIMV2, every network adapter that has a manufacturer value and
            ' writes each adapter's name on its own line.
            query = New ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapter WHERE Manufacturer <> NULL", "root\CIMV2")
            For Each item As ManagementObject In query.Get
                WriteInfo(CStr(item("Name")))
            Next
        Else
            ' Reached when the major version is below 6.
            WriteInfo("Hotfix Q2552896 installed")
        End If

        WriteInfo("")
        WriteInfo("")

        ' Column header for the rows written by WriteFileInfo.
        WriteInfo("FILE".PadRight(125) & _
                  "LASTMOD.".PadRight(20) & _
                  "ASSEMBLY".PadRight(20))
        WriteInfo("----------------------------------------------------------------------------------------------------------------------------------------------------------------------------".PadRight(125) & _
                  "-------------------".PadRight(20) & _
                  "-------------------".PadRight(20))


        ' Each DLL name is looked up in WriteFileInfo's fixed folder list and produces one row, in
        ' this order.
        WriteFileInfo("DO_900_Connection.dll")
        WriteFileInfo("DO_900_10.dll")
        WriteFileInfo("DO_900_2005.dll")
        WriteFileInfo("DO_904_10.dll")
        WriteFileInfo("DO_905_Connection.dll")
        WriteFileInfo("DO_905_10.dll")
        WriteFileInfo("DO_905_2005.dll")
        WriteFileInfo("DO_907_10.dll")
        WriteFileInfo("DO_910_10.dll")
        WriteFileInfo("IDO_997_10.dll")
        WriteFileInfo("DO_998_Connection.dll")
        WriteFileInfo("DO_998_Aspects.dll")
        WriteFileInfo("DO_998_Linkup.dll")
        WriteFileInfo("DO_999_Connection.dll")
        WriteFileInfo("DocSearchLib.dll")
        WriteFileInfo("DO_SM_ClientInformation.dll")
        WriteFileInfo("DO_SM_SignalMonitorTools.dll")
        WriteFileInfo("DO_Tools.dll")
        WriteFileInfo("DO_UserManagement.dll")

        ' RunSystem must run before sInfo is copied into the text box so that its rows are
        ' included. The copy also replaces the progress lines RunSystem writes directly into
        ' txtInfo.
        RunSystem()
        txtInfo.Text = sInfo

        DoLog()
    End Sub

    ''' <summary>
    ''' Connects to the default system, then walks the structure cursor twice to count own and
    ''' inherited aspects of RootFolder objects. It then probes network shares named after each
    ''' Services child. If the connection fails it returns before writing anything, so this section
    ''' is missing and Button1 stays visible.
    ''' </summary>
    Private Sub RunSystem()
        Dim asp As ABBAspects
        Dim ao As ABBObjects = Nothing
        Dim os As ABBSystem
        Dim oss As ABBSystems
        Dim ct As ABBStructureCursor

        ' A failure at any of these four steps ends up in the single Catch, which shows a WinForms
        ' message box and leaves RunSystem.
        Try
            oss = New ABBSystemsClass
            os = oss.DefaultSystem

            ao = CType(os.Objects("Services"), ABBObjects)
            ct = os.StructureCursor
        Catch
            System.Windows.Forms.MessageBox.Show("No access to 800xA System")
            Return
        End Try

        WriteInfo("")
        WriteInfo("Mark objects below Libraries, get inherited aspect count")
        WriteInfo("-------------------------------------------------------------------------------------------------------------------------------")

        ' Positions the cursor, marks the subtree and steps to the next object. The loop stops
        ' only when the current object's name is "Operator Workplace"; moven is assigned but is
        ' not part of the loop condition.
        ct.SetCursor("Libraries", "Aspect Systems")
        ct.MarkSubtree()
        Dim moven As Boolean
        moven = ct.CursorNext

        Dim asNocount As Long
        Dim asWithcount As Long

        ' Only objects whose type is RootFolder produce a row; every other object is just passed
        ' by CursorNext.
        While ct.Object.Name <> "Operator Workplace"
            If ct.Object.ObjectType.Name = "RootFolder" Then
                'Aspect ohne InheritedAspects anzeigen
                asp = os.AspectCategories.AspectCategory(ct.Object.id).Aspects
                ' The same Aspects collection is counted twice, first without and then with
                ' inherited aspects. For example, 12 own aspects and 17 in total give asNocount 12
                ' and asWithcount 5.
                asp.IncludeInheritedAspects(False)
                asNocount = asp.Count
                asp.IncludeInheritedAspects(True)
                asWithcount = asp.Count - asNocount

                ' Names containing "#" get an extra tab, a "!" before the counts and a trailing
                ' MAXERROR tag.
                If ct.Object.Name.Contains("#") Then
                    WriteInfo(ct.Object.id & vbTab & vbTab & ct.Object.Name.PadRight(80) & vbTab & vbTab & _
                             "!" & asNocount.ToString.PadLeft(5) & asWithcount.ToString.PadLeft(5) & vbTab & "MAXERROR")
                Else
                    ' Row layout: id, two tabs, name padded to 80, a tab, then both counts
                    ' right-aligned in 5 columns, for example "   12    5".
                    WriteInfo(ct.Object.id & vbTab & vbTab & ct.Object.Name.PadRight(80) & vbTab & _
                             asNocount.ToString.PadLeft(5) & asWithcount.ToString.PadLeft(5) & vbTab)
                End If
            End If
            moven = ct.CursorNext
        End While


        WriteInfo("")
        WriteInfo("Mark objects below Aspect Systems, get inherited aspect count")
        WriteInfo("-------------------------------------------------------------------------------------------------------------------------------")

        ' Second pass with the same counting and row layout, starting at "Aspect Systems" and
        ' ending when an object named "Services" is reached.
        ct.SetCursor("Aspect Systems", "Aspect Systems")
        ct.MarkSubtree()
        moven = ct.CursorNext

        While ct.Object.Name <> "Services"
            If ct.Object.ObjectType.Name = "RootFolder" Then
                'Aspect ohne InheritedAspects anzeigen
                asp = os.AspectCategories.AspectCategory(ct.Object.id).Aspects
                asp.IncludeInheritedAspects(False)
                asNocount = asp.Count
                asp.IncludeInheritedAspects(True)
                asWithcount = asp.Count - asNocount

                If ct.Object.Name.Contains("#") Then
                    WriteInfo(ct.Object.id & vbTab & vbTab & ct.Object.Name.PadRight(80) & vbTab & vbTab & _
                             "!" & asNocount.ToString.PadLeft(5) & asWithcount.ToString.PadLeft(5) & vbTab & "MAXERROR")
                Else
                    WriteInfo(ct.Object.id & vbTab & vbTab & ct.Object.Name.PadRight(80) & vbTab & _
                             asNocount.ToString.PadLeft(5) & asWithcount.ToString.PadLeft(5) & vbTab)
                End If
            End If
            moven = ct.CursorNext
        End While

        WriteInfo("")
        WriteInfo("")
        WriteInfo("--------------------------------------------------------------------------------------------------------------------------------")

        Dim Message As String
        Dim messagepath As String
        Dim n As Integer

        n = 0
        ' Index loop over the Services children, from 0 to Count-1. The child named "Services" is
        ' skipped, and every other child's name is used as the host part of UNC paths.
        While n < ao.Count
            If ao.Object(n).Name <> "Services" Then

                Message = "NULL"
                messagepath = "NULL"

                ' Both tags stay "NULL" unless the host's templates share exists. Directory.Exists
                ' returns False for unreachable or inaccessible paths rather than throwing.
                If System.IO.Directory.Exists("\\" & ao.Object(n).Name & "\templates") Then
                    ' Only the first existing subfolder in this order decides Message: app, then
                    ' ini, then TrendDefinitions, then MonitorAreaDefinitions. If none of them
                    ' exists, Message stays "NULL".
                    If System.IO.Directory.Exists("\\" & ao.Object(n).Name & "\templates\app") Then
                        Message = "MAXERROR"
                    ElseIf System.IO.Directory.Exists("\\" & ao.Object(n).Name & "\templates\ini") Then
                        Message = "ERROR"
                    ElseIf System.IO.Directory.Exists("\\" & ao.Object(n).Name & "\templates\TrendDefinitions") Then
                        Message = "WARNING"
                    ElseIf System.IO.Directory.Exists("\\" & ao.Object(n).Name & "\templates\MonitorAreaDefinitions") Then
                        Message = "MAXERROR"
                    End If

                    ' These are separate shares on the same host, tested in priority order.
                    ' Because templates is already known to exist here, the last branch always
                    ' sets at least WARNING.
                    If System.IO.Directory.Exists("\\" & ao.Object(n).Name & "\Shared SignalMonitor Data") Then
                        messagepath = "MAXERROR"
                    ElseIf System.IO.Directory.Exists("\\" & ao.Object(n).Name & "\Shared SignalMonitor Config") Then
                        messagepath = "ERROR"
                    ElseIf System.IO.Directory.Exists("\\" & ao.Object(n).Name & "\Shared Graphic Editor Data") Then
                        messagepath = "MAXERROR"
                    ElseIf System.IO.Directory.Exists("\\" & ao.Object(n).Name & "\templates") Then
                        messagepath = "WARNING"
                    End If
                End If


                ' Progress line written straight into the text box, with DoEvents letting it
                ' paint. The whole text is later overwritten with sInfo.
                txtInfo.Text = txtInfo.Text & Environment.NewLine & ao.Object(n).Name & " - check for directories"

                System.Windows.Forms.Application.DoEvents()
                ' For example, host SRV1 with only templates\ini and no other share gives "SRV1"
                ' padded to 50, then "ERROR", a tab and "WARNING".
                Message = ao.Object(n).Name.PadRight(50) & Message & vbTab & messagepath
                WriteInfo(Message)
            End If
            n = n + 1
        End While
        ' Static guidance text; nothing is checked for this section.
        WriteInfo("")
        WriteInfo("History signals in DATA properties of objects")
        WriteInfo("--------------------------------------------------------------------------------------------------------------------------------")
        WriteInfo("Not checked automatically.")
        WriteInfo("Check the DATA properties of the objects for history signals.")
        WriteInfo("Use the Plant Explorer to inspect objects.")
        WriteInfo("See the manual.")

        ct = Nothing
        os = Nothing
        oss = Nothing
        ao = Nothing
        asp = Nothing

        ' Reached only when the connection succeeded and both passes finished, so the button
        ' remains visible only after an early return.
        Button1.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Asks before writing, with a different prompt for overwrite and for a new file. Any answer
    ''' other than Yes leaves answer at its default False, so nothing is written.
    ''' </summary>
    Private Sub DoLog()
        Dim answer As Boolean
        If System.IO.File.Exists(sAppPath & "\info.txt") Then
            If MessageBox.Show(sAppPath & "\info.txt already exists." & Environment.NewLine & "Overwrite file?", "800xA Info", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                answer = True
            End If
        Else
            If MessageBox.Show("Write file: " & Environment.NewLine & sAppPath & "\info.txt" & vbCrLf, "800xA Info", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                answer = True
            End If
        End If

        If answer = True Then
            ' Writes txtInfo.Text rather than sInfo. The False argument replaces any existing file
            ' instead of appending to it.
            Dim wr As New StreamWriter(sAppPath & "\info.txt", False)
            wr.WriteLine(txtInfo.Text)
            wr.Close()
            wr.Dispose()
            wr = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Adds one line to sInfo. A Nothing argument becomes an empty line, because concatenation
    ''' treats it as an empty string.
    ''' </summary>
    Private Sub WriteInfo(ByVal Info As String)
        sInfo = sInfo & Info & Environment.NewLine
    End Sub

    ''' <summary>
    ''' Tries the candidate folders one after another and keeps the first path where the file
    ''' exists. If none matches, checkPath ends as "" and the row falls back to NOT_EXISTS values.
    ''' </summary>
    Private Sub WriteFileInfo(ByVal fName As String)

        Dim assVersion As String
        Dim assDate As String
        Dim assFileVersion As String

        Dim checkPath As String
        checkPath = "C:\windows\Assembly\GAC_MSIL\" & fName
        If System.IO.File.Exists(checkPath) = False Then
            checkPath = "C:\windows\Microsoft.NET\Framework\v2.0.50727\" & fName
            If System.IO.File.Exists(checkPath) = False Then
                checkPath = "C:\windows\Microsoft.NET\Framework\v1.1.4322\" & fName
                If System.IO.File.Exists(checkPath) = False Then
                    checkPath = "C:\Program Files\ABB 800xA\Base\bin\" & fName
                    If System.IO.File.Exists(checkPath) = False Then
                        checkPath = "C:\Programme\ABB 800xA\Base\bin\" & fName
                        If System.IO.File.Exists(checkPath) = False Then
                            checkPath = "C:\Program Files\ABB 800xA\Base\bin\" & fName
                            If System.IO.File.Exists(checkPath) = False Then
                                checkPath = "C:\Program Files\ABB Industrial IT\Inf\Common Components 10.0 SP1\" & fName
                                If System.IO.File.Exists(checkPath) = False Then
                                    checkPath = "C:\Programme\ABB Industrial IT\Inf\Common Components 10.0 SP1\" & fName
                                    If System.IO.File.Exists(checkPath) = False Then
                                        checkPath = "D:\Program Files\ABB Industrial IT\Inf\Common Components 10.0 SP1\" & fName
                                        If System.IO.File.Exists(checkPath) = False Then
                                            checkPath = "D:\Programme\ABB Industrial IT\Inf\Common Components 10.0 SP1\" & fName
                                            If System.IO.File.Exists(checkPath) = False Then
                                                checkPath = "E:\Program Files\ABB Industrial IT\Inf\Common Components 10.0 SP1\" & fName
                                                If System.IO.File.Exists(checkPath) = False Then
                                                    checkPath = "E:\Programme\ABB Industrial IT\Inf\Common Components 10.0 SP1\" & fName
                                                    If System.IO.File.Exists(checkPath) = False Then
                                                        checkPath = "C:\Program Files (x86)\ABB Industrial IT\Inf\Common Components 10.0 SP1\" & fName
                                                        If System.IO.File.Exists(checkPath) = False Then
                                                            checkPath = "C:\Program Files (x86)\ABB 800xA\Base\bin\" & fName
                                                            If System.IO.File.Exists(checkPath) = False Then
                                                                checkPath = "D:\Program Files (x86)\ABB Industrial IT\Inf\Common Components 10.0 SP1\" & fName
                                                                If System.IO.File.Exists(checkPath) = False Then
                                                                    ' The program's own folder, taken from sAppPath, is
                                                                    ' tried after the fixed folders.
                                                                    checkPath = sAppPath & "\" & fName
                                                                    If System.IO.File.Exists(checkPath) = False Then
                                                                        If System.IO.File.Exists(checkPath) = False Then
                                                                            checkPath = System.Environment.GetEnvironmentVariable("SystemRoot") & "\system32\drivers\etc\" & fName
                                                                            If System.IO.File.Exists(checkPath) = False Then
                                                                                checkPath = System.Environment.GetEnvironmentVariable("SystemRoot").Replace("windows", "winnt") & "\system32\drivers\etc\" & fName
                                                                                If System.IO.File.Exists(checkPath) = False Then
                                                                                    checkPath = ""
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' The file name is padded to 130 columns to start the row.
        Dim msg As String = fName.PadRight(130)
        Dim filever As FileVersionInfo

        Try
            If checkPath = "" Then
                assDate = "NOT_EXISTS"
            Else
                ' Example of the date column: "2012-03-05 (14:07:09)". Any exception from reading
                ' the time also gives NOT_EXISTS.
                assDate = System.IO.File.GetLastWriteTime(checkPath).ToString("yyyy-MM-dd (HH:mm:ss)")
            End If
        Catch ex As Exception
            assDate = "NOT_EXISTS"
        End Try

        Try
            assVersion = AssemblyName.GetAssemblyName(checkPath).Version.ToString
        Catch ex As Exception
            assVersion = "NOT_EXISTS"
        End Try

        Try
            ' Reads the version resource of the file found. An empty path makes the call throw,
            ' which gives NOT_EXISTS.
            filever = FileVersionInfo.GetVersionInfo(checkPath)
            assFileVersion = filever.FileVersion
        Catch ex As Exception
            assFileVersion = "NOT_EXISTS"
        End Try

        ' Row layout: the 130-wide name, the date padded to 22, then the file version padded to
        ' 20.
        WriteInfo(msg & assDate.PadRight(22) & assFileVersion.PadRight(20))

    End Sub

    ''' <summary>
    ''' Lets the user save the report again, for example after declining the prompt that follows
    ''' RunInfos.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Button1.Click
        DoLog()
    End Sub

    Private Function AssemblyResolve(sender As Object, args As ResolveEventArgs) As Assembly
        Try
            Dim AssemblyNamePart = args.Name.Split(","c)(0)
            If (AssemblyNamePart.StartsWith("PresentationFramework")) Then
                Return Nothing
            End If

            ' Searches under SystemRoot\assembly, trying the upper-case GAC_MSIL spelling before
            ' the lower-case one.
            Dim BasePath = System.Environment.GetEnvironmentVariable("SystemRoot") & "\assembly\gac_msil"
            Dim BasePathForStore As String = BasePath

            BasePathForStore = BasePathForStore.Replace("gac_msil", "GAC_MSIL")

            Dim SearchPaths As String() = New String() {BasePathForStore, BasePath}

            Dim SearchPath As String

            For Each SearchPath In SearchPaths
                ' The GAC keeps each assembly as <folder>\<name>\<version>_<culture>_<token>\<name>.dll.
                Dim AssemblyDir As String = SearchPath & "\" & AssemblyNamePart
                If System.IO.Directory.Exists(AssemblyDir) Then
                    ' Searches recursively below the folder named after the assembly for a file
                    ' named after it with a .dll extension.
                    For Each AssemblyPath As String In System.IO.Directory.GetFiles(AssemblyDir, AssemblyNamePart & ".dll", SearchOption.AllDirectories)
                        ' Loads the first file found, whatever its version.
                        Return Assembly.LoadFrom(AssemblyPath)
                    Next
                End If
            Next
        Catch
            ' Any exception, such as a denied directory listing or a failed load, is reported to
            ' the runtime as no assembly found.
            Return Nothing
        End Try

        Return Nothing

    End Function

End Class
