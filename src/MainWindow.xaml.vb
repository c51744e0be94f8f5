' Runs a licensed, timer-paced extraction that walks the aspects of selected aspect categories in
' the connected automation system and hands each one to a SnapshotWindow for capture. The
' constructor connects to the system, reads command-line options, prepares the output folders and
' decrypts a license file against the machine's network adapter addresses. It then parses the
' decrypted text into the category list (dic) and the labels. Start archives earlier output and
' drives GetNext from a 10 ms DispatcherTimer, which moves the per-category positions in dicPos
' forward only once the snapshot window reports it is done. A typed key sequence reveals a button
' that decrypts the produced info files into a separate folder.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading

Imports System.Runtime.InteropServices

Imports Afw.Interop.ABBObjectAutomationInterfaces
Imports System.IO
Imports System.Reflection


Imports ABB.xA.Core
Imports ABB.xA.Core.AspectObjects


Imports System.Security.Cryptography
Imports System.Windows.Controls.Primitives


''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Partial Public Class MainWindow


    ''' <summary>
    ''' Set in the constructor from the default system; its AspectCategories are queried by
    ''' InitAspects and SetAspects.
    ''' </summary>
    Private mySystem As Afw.Interop.ABBObjectAutomationInterfaces.ABBSystem
    Private mySystems As Afw.Interop.ABBObjectAutomationInterfaces.ABBSystems
    Private myObject As Afw.Interop.ABBObjectAutomationInterfaces.ABBObject
    Private myAspect As Afw.Interop.ABBObjectAutomationInterfaces.ABBAspect
    ''' <summary>
    ''' Aspect list of the category being walked; SetAspects replaces it and GetNext indexes it with
    ''' that category's dicPos value.
    ''' </summary>
    Private myAspects As Afw.Interop.ABBObjectAutomationInterfaces.ABBAspects

    'List of Aspects
    Private dic As Dictionary(Of String, String) = New Dictionary(Of String, String)
    'List of Aspects Position
    Private dicPos As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
    'Number of Aspect
    Private myAspectsCount As Integer = 0
    'Current Aspect Category
    Private AspectCategory As String
    'Loop Timer 
    Private mainTimer As DispatcherTimer
    'Looper 
    Private Running As Boolean
    'Snapshot Window
    Private myGraphic As SnapshotWindow

    ''' <summary>
    ''' Created once in the constructor, passed to every GetGraphic call and disposed in
    ''' Window_Closing.
    ''' </summary>
    Private objectManager As IDisposableObjectManager

    ''' <summary>
    ''' Get the Mac Adress in an ArrayList
    ''' </summary>
    ''' <returns></returns>
    Public Function getMacAddress() As Object

        Dim addr = ""

        Dim listAddr As New ArrayList 'List of mac Adress

        For Each adapter As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()

            ' An adapter without a physical address gives an empty string and is skipped, so the
            ' list can be empty.
            addr = adapter.GetPhysicalAddress().ToString()

            If addr <> "" Then
                listAddr.Add(addr)

            End If

        Next


        ' Returned as Object; the constructor casts it back to ArrayList and tries each address as
        ' part of a license key.
        Return listAddr

    End Function


    ''' <summary>
    ''' Inital Params for Assystem Snapshot
    ''' </summary>
    Private args As Dictionary(Of String, String) = New Dictionary(Of String, String)

    ''' <summary>
    ''' Parse Command Line Params
    ''' </summary>
    ''' <returns></returns>
    Private Function ParseCommandLineArgs() As Dictionary(Of String, String)
        ' Options match by case-insensitive prefix and take everything after the first equals
        ' sign, e.g. -Mode=AUTO stores "auto" under "mode"; drive keeps its case. A repeated
        ' option makes Add throw ArgumentException.
        Dim args As New Dictionary(Of String, String)()
        Dim curArgValue As String = ""
        ' The first element is the program path, which matches none of the prefixes.
        For Each arg As String In Environment.GetCommandLineArgs()
            If arg.ToLower().StartsWith("-drive=") Then
                curArgValue = arg.Substring(arg.IndexOf("=") + 1)
                args.Add("drive", curArgValue)

            End If

            If arg.ToLower().StartsWith("-mode=") Then
                curArgValue = arg.Substring(arg.IndexOf("=") + 1).ToLower()
                args.Add("mode", curArgValue)
            End If

            If arg.ToLower().StartsWith("-precision=") Then
                curArgValue = arg.Substring(arg.IndexOf("=") + 1).ToLower()
                args.Add("precision", curArgValue)
            End If
        Next
        Return args
    End Function

    ''' <summary>
    ''' Keys typed in the main window build up here and are compared against confidentielPrg in
    ''' Window_KeyUp.
    ''' </summary>
    Private Key As String = ""

    ''' <summary>
    ''' Given to SnapshotWindow and used by BtnFileDecrypt_Click to decrypt the info files.
    ''' </summary>
    Private passwordPelronoFileInfo As String = "<FILE_INFO_PASSWORD>"
    Private confidentielPrg As String = "<UNLOCK_KEY_SEQUENCE>"
    ''' <summary>
    ''' Appended to each adapter address to form the key that tries to decrypt the license text.
    ''' </summary>
    Private confidentielLic As String = "<LICENSE_KEY_SUFFIX>"

    ''' <summary>
    ''' Looked for in the settings folder first, then in the executable's folder.
    ''' </summary>
    Private PelronoLicense As String = "800xA_Pelrono_License.txt"

    ''' <summary>
    ''' CodeBase is a file URI, so GetDirectoryName yields e.g. "file:\C:\app", and the Replace
    ''' leaves "C:\app".
    ''' </summary>
    Private CurrentPath As String = Path.GetDirectoryName([Assembly].GetExecutingAssembly().GetName().CodeBase).Replace("file:\", "")

    Private Function AssemblyResolve(sender As Object, args As ResolveEventArgs) As [Assembly]
        Try
            Dim part As String = args.Name.Split(","c)(0)
            If (part.StartsWith("System.")) Then
                Return Nothing
            End If
            ' Probes "<SIGMA_ROOT_DIR>\bin\<name>.dll", first in a variant of that path with one
            ' folder name swapped, then in the path itself; the first existing file is loaded.
            Dim sDir As String = Environment.GetEnvironmentVariable("SIGMA_ROOT_DIR") & "\bin"
            ' Replace graphics dirs
            For Each sPath As String In New String() {
                sDir.Replace("Process Portal A", "Process Graphics"), sDir
            }
                Dim sAsmPath As String = String.Format("{0}\{1}.dll", sPath, part)
                If File.Exists(sAsmPath) Then
                    Return [Assembly].LoadFrom(sAsmPath)
                End If
            Next
        Catch ex As Exception
            'Ignore
        End Try
        ' Returning Nothing lets the runtime report the assembly as not found.
        Return Nothing
    End Function

    'Constructeur
    Public Sub New()

        Dim listAddr As ArrayList 'List of mac Adress
        Dim Validmac As Boolean = False

        ' Registered before the automation classes are first created, so assemblies they need can
        ' be resolved from the probe folders.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolve

        Dim GotLicense As String = ""

        Try
            ' Without a reachable system the window is closed and the rest of the constructor is
            ' skipped.
            mySystems = New ABBSystemsClass
            mySystem = mySystems.DefaultSystem()
        Catch ex As Exception
            MessageBox.Show("800xA System not found !")
            Close()
            Return
        End Try


        args = ParseCommandLineArgs()

        ' Defaults when an option is absent: drive C:, manual mode, precision 2.
        If Not args.TryGetValue("drive", myDrive) Then
            myDrive = "C:"
        End If
        If Not args.TryGetValue("mode", myMode) Then
            myMode = "manual"
        End If

        If Not args.TryGetValue("precision", Precision) Then
            Precision = 2
        End If

        ' Precision is clamped to 1..4 before it reaches SnapshotWindow, e.g. 7 becomes 4 and 0
        ' becomes 1.
        If Precision < 1 Then
            Precision = 1
        End If

        If Precision > 4 Then
            Precision = 4
        End If

        ' The drive value is used as a folder root, so it must already exist.
        If Not Directory.Exists(myDrive) Then
            MessageBox.Show("Folder " & myDrive & " doesn't exist !")
            Close()
            Return
        End If

        ' Folder paths end with a backslash because file names are appended directly, e.g. "C:"
        ' gives "C:\DBDoc\PelronoSettings\".
        RepPelronoSettings = myDrive & "\DBDoc\PelronoSettings\"
        RepPelronoInfo = myDrive & "\DBDoc\Graphics\PelronoInfo\"
        RepPelronoSnapshot = myDrive & "\DBDoc\Graphics\PelronoSnapshot\"
        RepPelronoDecrypt = myDrive & "\DBDoc\Graphics\PelronoInfoDecrypt\"

        InitializeComponent()


        ' LblMac later holds the decrypted license text, so it starts empty to let the check after
        ' the loop detect that no address worked.
        LblMac.Content = ""

        objectManager = ObjectManagerFactory.CreateObjectManager(System800xA.GetCurrent)

        Try

            ' The Last subfolders receive the previous run's files in StartStopExtraction.
            If Not Directory.Exists(RepPelronoInfo) Then
                Directory.CreateDirectory(RepPelronoInfo)
            End If

            If Not Directory.Exists(RepPelronoSnapshot) Then
                Directory.CreateDirectory(RepPelronoSnapshot)
            End If

            If Not Directory.Exists(RepPelronoSettings) Then
                Directory.CreateDirectory(RepPelronoSettings)
            End If

            If Not Directory.Exists(RepPelronoInfo & "Last") Then
                Directory.CreateDirectory(RepPelronoInfo & "Last")
            End If

            If Not Directory.Exists(RepPelronoSnapshot & "Last") Then
                Directory.CreateDirectory(RepPelronoSnapshot & "Last")
            End If

            listAddr = CType(getMacAddress(), System.Collections.ArrayList)

            Dim i As Integer = 0

            ' If neither file exists, GotLicense stays empty.
            If File.Exists(RepPelronoSettings & PelronoLicense) Then
                GotLicense = File.ReadAllText(RepPelronoSettings & PelronoLicense)
            Else
                If File.Exists(CurrentPath & "\" & PelronoLicense) Then
                    GotLicense = File.ReadAllText(CurrentPath & "\" & PelronoLicense)
                End If
            End If

            ' Tries each adapter address in turn and stops at the first one whose key decrypts the
            ' license to non-empty text; a CryptographicException from a wrong key just moves on
            ' to the next address.
            While i < listAddr.Count And Not Validmac
                Dim objEncrypter As New Encrypter(CType(listAddr(i) & confidentielLic, String))
                Try
                    LblMac.Content = objEncrypter.DecryptData(GotLicense)
                    If LblMac.Content <> "" Then
                        Validmac = True
                    End If
                Catch ex As System.Security.Cryptography.CryptographicException

                End Try
                objEncrypter = Nothing
                i = i + 1

            End While

        Catch ex As Exception
            ' Any other failure (folders, file read) is shown and leaves LblMac empty unless a
            ' decrypt already succeeded.
            MessageBox.Show(ex.Message)
        End Try

        ' Start is only enabled here, when some address decrypted the license.
        If LblMac.Content = "" Then

            LblMac.Content = "Invalid License." & Environment.NewLine & "Please fill and send Info.txt file to Example Vendor Co support@vendor.example"

        Else
            BtnStart.IsEnabled = True

        End If

        ' Only the first character of the newline sequence is used as separator, so every later
        ' line keeps a leading line-feed; the parsing below trims or skips that first character
        ' because of it.
        Dim words As String() = LblMac.Content.ToString().Split(New Char() {System.Environment.NewLine})

        Dim capture As String = ""

        dic.Clear()

        For Each word As String In words

            ' Section headers switch the capture mode: "ASPECTS PG2" starts category capture,
            ' "NODE" or "ASPECTS VB" ends it, and "CREATED BY" starts label capture.
            If word.Trim().StartsWith("ASPECTS PG2") Then
                capture = "ASPECTS PG2"
            End If

            If word.Trim().StartsWith("NODE") Or word.Trim().StartsWith("ASPECTS VB") Then
                capture = ""
            End If

            If word.Trim().StartsWith("CREATED BY") Then
                capture = "CREATED BY"
            End If

            If capture = "ASPECTS PG2" Then
                ' Only category lines ending in one of the six x-y flags are kept; the flag is the
                ' last three characters and decides in InitAspects and SetAspects whether
                ' inherited aspects are included.
                If word.Trim().EndsWith("1-0") Or word.Trim().EndsWith("0-1") Or word.Trim().EndsWith("1-1") Or word.Trim().EndsWith("2-0") Or word.Trim().EndsWith("0-2") Or word.Trim().EndsWith("2-2") Then
                    'TRIM IMPORTANT FOR ME

                    If word.TrimStart().StartsWith("{") Then
                        ' A line starting with "{" is keyed by its first 38 characters, the length
                        ' of a braced GUID.
                        dic.Add(word.TrimStart().Substring(0, 38).Trim, word.Substring(word.Length - 3).Trim)
                    Else
                        ' Otherwise the key is the 71-character name column after the leading
                        ' line-feed, the same width InitAspects pads names to for display.
                        dic.Add(word.Substring(1, 71).Trim, word.Substring(word.Length - 3).Trim)
                    End If
                End If
            End If

            If capture = "CREATED BY" Then
                ' A "====" line clears all four labels, so the lines after the last such rule are
                ' the ones shown.
                If word.Trim().StartsWith("====") Then
                    Label2.Content = ""
                    Label1.Content = ""
                    Label3.Content = ""
                    Label6.Content = ""
                Else
                    ' Lines fill Label2, Label1, Label3 and Label6 in that order; a blank line
                    ' trims to "" and so leaves the slot free.
                    If Label2.Content = "" Then
                        Label2.Content = word.Trim
                    Else
                        If Label1.Content = "" Then
                            Label1.Content = word.Trim
                        Else
                            If Label3.Content = "" Then
                                Label3.Content = word.Trim
                            Else
                                If Label6.Content = "" Then
                                    Label6.Content = word.Trim
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next



        ' Label6's text is passed to the snapshot window together with the folders, password and
        ' precision.
        myGraphic = New SnapshotWindow(passwordPelronoFileInfo, RepPelronoInfo, RepPelronoSnapshot, RepPelronoSettings, Precision, CStr(Label6.Content))
        ' Marked done so the first GetNext call can dispatch an aspect at once.
        myGraphic.isDone = True

        ' Auto mode starts extraction immediately, or closes the window when the license check
        ' failed.
        If myMode = "auto" Then
            If BtnStart.IsEnabled Then

                InitAspects()
                StartStopExtraction()
            Else


                StopApp(True)
                Return

            End If

        End If
        myGraphic.Activate()
        myGraphic.Show()

    End Sub


    ''' <summary>
    ''' Spy Window Key
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Window_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp

        ' While the hidden buttons are visible, every key clears the buffer and changes nothing
        ' else.
        If BtnHide.Visibility = Windows.Visibility.Visible Then
            Key = ""
            Return
        End If

        If e.Key >= System.Windows.Input.Key.A And e.Key <= System.Windows.Input.Key.Z Then
            Key = Key + e.Key.ToString
        End If

        If e.Key >= System.Windows.Input.Key.NumPad0 And e.Key <= System.Windows.Input.Key.NumPad9 Then
            ' Key names give the digit, e.g. "NumPad7".Substring(7) is "7" and "D3".Substring(1)
            ' is "3".
            Key = Key + e.Key.ToString().Substring(7)
        End If

        If e.Key >= System.Windows.Input.Key.D0 And e.Key <= System.Windows.Input.Key.D9 Then
            Key = Key + e.Key.ToString.Substring(1)
        End If

        ' Any key that leaves the buffer not ending in the sequence hides the buttons again.
        If Key.EndsWith(confidentielPrg) Then

            BtnHide.Visibility = Windows.Visibility.Visible
            BtnFileDecrypt.Visibility = Windows.Visibility.Visible
        Else
            BtnHide.Visibility = Windows.Visibility.Hidden
            BtnFileDecrypt.Visibility = Windows.Visibility.Hidden
        End If

    End Sub

    'Next Aspect
    Private Sub GetNext()


        ' Remove timer event On launching a new one
        If mainTimer IsNot Nothing Then
            ' Only one timer is kept; the previous one is stopped before a new one is created at
            ' the end.
            mainTimer.IsEnabled = False
            mainTimer.Stop()
            mainTimer = Nothing
        End If

        'First time
        If AspectCategory = "" Then
            ' On the first call SetAspects picks the first category whose position is below the
            ' finished marker.
            SetAspects()
        End If


        ' While the snapshot window is still busy, or extraction is paused, the call only re-arms
        ' the timer and polls again 10 ms later.
        If myGraphic.isDone And Running Then

            myAspect = Nothing

            If AspectCategory <> "" Then

                ' Positions start at -1, so the first step gives index 0, shown as "1/N".
                If dicPos(AspectCategory) < myAspectsCount - 1 Then
                    dicPos.Item(AspectCategory) = dicPos(AspectCategory) + 1
                    myAspect = myAspects.Aspect(dicPos(AspectCategory))
                    myObject = myAspect.Object
                    lblFile.Content = myAspect.AspectCategory.Name & " : " & (dicPos(AspectCategory) + 1).ToString & "/" & myAspectsCount & " " & myObject.Name & ":" & myAspect.Name
                Else
                    ' 999999999 marks a category as finished; SetAspects then moves on to the next
                    ' unfinished one.
                    dicPos.Item(AspectCategory) = 999999999
                    SetAspects()

                    If AspectCategory <> "" Then

                        ' The newly chosen category still sits at -1, so it also starts at index
                        ' 0.
                        dicPos.Item(AspectCategory) = dicPos(AspectCategory) + 1

                        myAspect = myAspects.Aspect(dicPos(AspectCategory))
                        myObject = myAspect.Object
                        lblFile.Content = myAspect.AspectCategory.Name & " : " & (dicPos(AspectCategory) + 1).ToString & "/" & myAspectsCount & " " & myObject.Name & ":" & myAspect.Name
                    End If

                End If

            End If

            ' No unfinished category is left: the run is over and isInitiated is reset so the next
            ' Start archives and restarts.
            If AspectCategory = "" Then
                lblFile.Content = "Completed successfully."
                isInitiated = False
                StopApp()
                Return
            End If


            myGraphic.isDone = False
            ' isDone is cleared before the call; the timer waits until the snapshot window sets it
            ' again. The category's flag goes along with the aspect.
            myGraphic.GetGraphic(myObject, myAspect, objectManager, dic(AspectCategory))

           
        End If


        ' Restart the timer
        mainTimer = New DispatcherTimer
        ' Each tick calls GetNext, which stops this timer and creates the next one.
        AddHandler mainTimer.Tick, Sub(sender, e) GetNext()
        mainTimer.Interval = New TimeSpan(0, 0, 0, 0, 10)
        mainTimer.Start()
    End Sub

    Private Sub BtnStart_Click(sender As Object, e As RoutedEventArgs) Handles BtnStart.Click
        InitAspects()
        StartStopExtraction()
    End Sub

    ''' <summary>
    ''' False until the first Start; then StartStopExtraction archives old output and resets
    ''' positions once per run.
    ''' </summary>
    Private isInitiated As Boolean

    Private RepPelronoInfo As String
    Private RepPelronoSnapshot As String
    Private RepPelronoSettings As String
    Private RepPelronoDecrypt As String
    Private myDrive As String
    Private myMode As String
    Private Precision As Integer

    ''' <summary>
    ''' Builds dicPos once per run and lists each category's aspect count in LblMac; the local
    ''' myAspects hides the field of that name.
    ''' </summary>
    Private Sub InitAspects()

        Dim myAspects As Afw.Interop.ABBObjectAutomationInterfaces.ABBAspects

        If isInitiated = False Then
            LblMac.Content = ""
            AspectCategory = ""
            dicPos.Clear()

            For Each key As String In dic.Keys
                Try
                    myAspects = mySystem.AspectCategories.AspectCategory(key).Aspects
                    ' Flags "1-0" and "2-0" exclude inherited aspects; the other flags include
                    ' them.
                    If dic(key) = "1-0" Or dic(key) = "2-0" Then
                        myAspects.IncludeInheritedAspects(False)
                    Else
                        myAspects.IncludeInheritedAspects(True)
                    End If

                    LblMac.Content = LblMac.Content & Environment.NewLine & mySystem.AspectCategories.AspectCategory(key).Name.PadRight(71) & " : " & myAspects.Count.ToString

                    ' Only categories with aspects get a position, so empty or failing categories
                    ' are never walked.
                    If myAspects.Count > 0 Then
                        dicPos.Add(key, -1)
                    End If
                Catch ex As Exception
                End Try
            Next
        End If


    End Sub


    Private Sub SetButtonState()
        If Running Then
            BtnStart.Content = "Pause"
            lblStop.Visibility = Windows.Visibility.Hidden
            lblRunning.Visibility = Windows.Visibility.Visible
        Else
            BtnStart.Content = "Start"
            lblStop.Visibility = Windows.Visibility.Visible
            lblRunning.Visibility = Windows.Visibility.Hidden
        End If
    End Sub


    Private Sub StartStopExtraction()

        Dim myFileLast As String

        ' Each call toggles between running and paused.
        Running = Not Running

        SetButtonState()

        ' First Time
        If isInitiated = False Then
            isInitiated = True
            ' Files from the previous run are moved into the Last folders, replacing same-named
            ' files there.
            Dim files() As String = Directory.GetFiles(RepPelronoInfo)

            For Each ffile In files

                ' Swaps the folder prefix, e.g. "...\PelronoInfo\a.txt" becomes
                ' "...\PelronoInfo\Last\a.txt".
                myFileLast = ffile.Replace(RepPelronoInfo, RepPelronoInfo & "Last\")

                If File.Exists(myFileLast) Then
                    File.Delete(myFileLast)
                End If

                Try
                    File.Move(ffile, myFileLast)
                Catch ex As Exception
                    MessageBox.Show(ffile & " can't be moved !")
                End Try

            Next

            files = Directory.GetFiles(RepPelronoSnapshot)

            For Each ffile In files

                myFileLast = ffile.Replace(RepPelronoSnapshot, RepPelronoSnapshot & "Last\")

                If File.Exists(myFileLast) Then
                    File.Delete(myFileLast)
                End If

                Try
                    File.Move(ffile, myFileLast)
                Catch ex As Exception

                    MessageBox.Show(ffile & " can't be moved !")

                End Try

            Next

            ' Every listed category restarts at -1, before its first aspect.
            For Each key As String In dic.Keys
                If dicPos.ContainsKey(key) Then
                    dicPos.Item(key) = -1
                End If
            Next

        End If
        
        
        ' A pause just leaves Running false; the next GetNext tick sees it and dispatches nothing.
        If Running Then
            GetNext()
        End If

    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs) Handles BtnClose.Click
       


        StopApp(True)


    End Sub

    Private Sub SetAspects()

        ' Picks the first unfinished category in dicPos order and reloads its aspect list and
        ' count; if none is left, AspectCategory stays "" and the count 0.
        myAspectsCount = 0
        AspectCategory = ""
        ' Retrieving the first Key that is not completed yet

        For Each key As String In dicPos.Keys

            ' Positions below the 999999999 marker are unfinished.
            If dicPos.Item(key) < 999999999 Then
                AspectCategory = key
                myAspects = mySystem.AspectCategories().AspectCategory(AspectCategory).Aspects

                If dic(AspectCategory) = "1-0" Or dic(AspectCategory) = "2-0" Then
                    myAspects.IncludeInheritedAspects(False)
                Else
                    myAspects.IncludeInheritedAspects(True)

                End If
                myAspectsCount = myAspects.Count()
                Exit Sub
            End If

        Next

    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' Marking every category finished means a later SetAspects finds nothing left to walk.
        For Each key As String In dic.Keys
            If dicPos.ContainsKey(key) Then
                dicPos.Item(key) = 999999999
            End If
        Next

        mySystem = Nothing
        mySystems = Nothing

        myAspect = Nothing
        myAspects = Nothing

        ' Both disposals are guarded because the constructor can close the window before they are
        ' created.
        If objectManager IsNot Nothing Then
            objectManager.Dispose()
        End If

        If myGraphic IsNot Nothing Then
            myGraphic.Dispose()
        End If


    End Sub

    Private Sub BtnHide_Click(sender As Object, e As RoutedEventArgs) Handles BtnHide.Click
        ' Hides the revealed buttons and clears the key buffer so the sequence must be typed
        ' again.
        BtnHide.Visibility = Windows.Visibility.Hidden
        BtnFileDecrypt.Visibility = Windows.Visibility.Hidden
        Key = ""
    End Sub


    Private Sub StopApp(Optional forceClosing As Boolean = False)

        ' Auto mode and forced calls close the window; manual mode only pauses and keeps the
        ' window open.
        If myMode = "auto" Or forceClosing Then

           
            Close()
            Close()

        Else
            Running = False
            SetButtonState()
        End If

        
    End Sub


    Private Sub BtnFileDecrypt_Click(sender As Object, e As RoutedEventArgs) Handles BtnFileDecrypt.Click

        Dim myContent As String


        Me.Cursor = Cursors.Wait

        ' The decrypt folder is emptied on each use, so it only holds output from the latest
        ' decryption.
        If Directory.Exists(RepPelronoDecrypt) Then

            ' Get the files in the directory and remove them
            Dim files As String() = Directory.GetFiles(RepPelronoDecrypt)

            ' Loop through the files and Delete them
            For Each f As String In files
                File.Delete(f)
            Next

        Else
            Directory.CreateDirectory(RepPelronoDecrypt)
        End If

        ' Get the files in the directory

        Dim filesF As String() = Directory.GetFiles(RepPelronoInfo)


        ' Loop through the files and decrypt them
        For Each f As String In filesF

            ' Each info file is decrypted through the snapshot window with the same password it
            ' was created with.
            myContent = myGraphic.Decrypt(f, passwordPelronoFileInfo)

            ' The file name is the path with the info folder prefix cut off, e.g.
            ' "...\PelronoInfo\a.txt" gives "a.txt" in the decrypt folder.
            Dim writer As New StreamWriter(RepPelronoDecrypt & f.Substring(RepPelronoInfo.Length), False)
            writer.WriteLine(myContent)
            writer.Close()
            writer.Dispose()

        Next

        Me.Cursor = Nothing

        MessageBox.Show("Completed !")

    End Sub

End Class
