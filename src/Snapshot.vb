Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports System.Windows.Xps
Imports System.Windows.Xps.Serialization
Imports System.Printing
Imports System.IO
Imports System.Windows.Xps.Packaging
Imports System.IO.Packaging
Imports System.Text
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Windows.Threading

Imports ABB.xA.Core
Imports ABB.xA.Core.AspectObjects
Imports xAOA = ABB.xA.Core.AspectObjects

Imports ABB.xA.ProcessGraphics
Imports ABB.xA.ProcessGraphics.Design
Imports ABB.xA.ProcessGraphics.Types
Imports ABB.xA.ProcessGraphics.Adapter.Implementation
Imports ABB.xA.ProcessGraphics.SystemAccess
Imports ABB.xA.ProcessGraphics.GDLSupport

Imports AfwDynamicGraphics


Imports Afw.Interop.ABBObjectAutomationInterfaces


''' <summary>
''' Builds a GraphicsViewerControl bound to a system access adapter, with one overload per
''' element-identity interface. The caller's previous control is disposed, and both the new control
''' and the identity object are passed back through the ByRef parameters.
''' </summary>
Public Class GraphicsViewerControlFactory

    ''' <summary>
    ''' Asks the adapter for a new element reference, disposes the control the caller passed in, and
    ''' builds the replacement on the result. The TryCast gives Nothing when the adapter's object
    ''' does not implement IElementInstanceReference, and that Nothing is what the new control
    ''' receives.
    ''' </summary>
    Public Sub GetGraphicsViewerControl(ByVal systemAccessAdapter As SystemAccessAdapter, ByRef graphicsViewerControl As GraphicsViewerControl, ByRef elementReference As IElementInstanceReference, ByVal displayMessage As DisplayMessage)
        Dim result As Object

        result = systemAccessAdapter.CreateElementReference
        If Not (graphicsViewerControl Is Nothing) Then
            ' Make sure to dispose the control if it is there
            graphicsViewerControl.Dispose()
        End If

        elementReference = TryCast(result, IElementInstanceReference)
        graphicsViewerControl = New GraphicsViewerControl(systemAccessAdapter, elementReference, Nothing, displayMessage)

    End Sub

    ''' <summary>
    ''' Same sequence as the overload above, but the adapter result is typed as IGenericElementId.
    ''' SnapshotWindow.GetGraphic picks this overload for aspects of category "Generic Element PG2"
    ''' or Code values "2-2", "0-2" and "2-0".
    ''' </summary>
    Public Sub GetGraphicsViewerControl(ByVal systemAccessAdapter As SystemAccessAdapter, ByRef graphicsViewerControl As GraphicsViewerControl, ByRef elementID As IGenericElementId, ByVal displayMessage As DisplayMessage)
        Dim result As Object

        result = systemAccessAdapter.CreateElementReference
        If Not (graphicsViewerControl Is Nothing) Then
            ' Make sure to dispose the control if it is there
            graphicsViewerControl.Dispose()
        End If

        elementID = TryCast(result, IGenericElementId)
        graphicsViewerControl = New GraphicsViewerControl(systemAccessAdapter, elementID, Nothing, displayMessage)

    End Sub

End Class
''' <summary>
''' Off-screen window that renders one graphic aspect into its canvas. It writes an encrypted text
''' description of the aspect under RepPelronoInfo and a PNG capture under RepPelronoSnapshot.
''' Callers run GetGraphic and then poll isDone, because the PNG is written later by a
''' DispatcherTimer tick.
''' </summary>
Public Class SnapshotWindow

    Inherits Window
    Implements IViewPanelHost
    Implements IDisposable

    Private bitmapSource As System.Windows.Media.Imaging.BitmapSource
    ''' <summary>
    ''' The watermark label is added only when the scaled graphic is wider than this many
    ''' device-independent units.
    ''' </summary>
    Private Const MinimumPelronoWidth As Integer = 425
    ''' <summary>
    ''' Graphics narrower than this are scaled up to this width before the screen-size limits are
    ''' applied.
    ''' </summary>
    Private Const MinimumGraphicWidth As Integer = 110
    ''' <summary>
    ''' Holds the viewer control and the optional watermark label. It is the window's content and
    ''' the panel captured to PNG.
    ''' </summary>
    Friend canvas As Canvas = New Canvas
    Private displayHeight As Double
    Private displayWidth As Double
    Private errorString As String = String.Empty
    Private graphicsViewerControl As GraphicsViewerControl
    Private imageCaptureTimer As DispatcherTimer
    Private element As Element
    Private elementStorage As ElementStorage
    Private systemAccessAdapter As SystemAccessAdapter
    Private iaspect As xAOA.IAspect
    Private myObject As ABBObject
    Private myAspect As ABBAspect
    Private myAspectRef As AspectRef
    ''' <summary>
    ''' Key text for Encrypter, used both to write the info file in GetGraphic and to read it back
    ''' in HasChanged.
    ''' </summary>
    Private password As String

    ''' <summary>
    ''' Set to True when GetGraphic stops early, fails, or finds no viewer to capture. It is also
    ''' set at the end of imageCaptureTimer_Tick once the PNG attempt is over.
    ''' </summary>
    Public isDone As Boolean

    Private elementReference As IElementInstanceReference
    Private elementId As IGenericElementId
    Private RepPelronoInfo As String
    Private Email As String

    Private RepPelronoSnapshot As String

    Private RepPelronoSettings As String

    ''' <summary>
    ''' Both ratios start at 1 and Precision is stored for the scaling in GetGraphic. The canvas is
    ''' made transparent with no margin and added as the window's content.
    ''' </summary>
    Public Sub New(ByVal password As String, ByVal RepPelronoInfo As String, ByVal RepPelronoSnapshot As String, ByVal RepPelronoSettings As String, ByVal Precision As Integer, ByVal Email As String)

        _RatioBack = 1
        _Ratio = 1

        _Precision = Precision
        Me.RepPelronoInfo = RepPelronoInfo
        Me.RepPelronoSnapshot = RepPelronoSnapshot
        Me.RepPelronoSettings = RepPelronoSettings
        Me.Email = Email


        Me.InitializeComponent()

        Me.password = password
        canvas.Margin = New Thickness(0)

        canvas.Background = System.Windows.Media.Brushes.Transparent
        Me.AddChild(canvas)

    End Sub

    ''' <summary>
    ''' Returns False only when both the previous info file and the PNG exist in the "Last\"
    ''' subfolders and the decrypted text starts with the aspect's current modification line. In
    ''' that case both files are moved up one level into RepPelronoInfo and RepPelronoSnapshot, so
    ''' they are kept without rendering again. myAspect must already be set, as GetGraphic does just
    ''' before calling this.
    ''' </summary>
    Public Function HasChanged(ByVal fileName As String) As Boolean
        ' Uses the same prefix GetGraphic writes as the first line of the report, so an unchanged
        ' aspect produces identical leading text.
        Dim ModificationTime As String = "Modification Date : " & myAspect.ModificationTime

        Dim CurrentFile As String = RepPelronoInfo + "Last\" + fileName
        ' The PNG shares the text file's base name; for example "Tank_1_Main_x_y.txt" maps to
        ' "Tank_1_Main_x_y.png".
        Dim CurrentPicFile As String = RepPelronoSnapshot + "Last\" + fileName.Replace(".txt", ".png")

        If File.Exists(CurrentFile) = False Then Return True
        If File.Exists(CurrentPicFile) = False Then Return True
        Dim value As String = Decrypt(CurrentFile, password)
        ' Decrypt gives an empty string when decryption fails, so an unreadable file counts as
        ' changed.
        If value.Length > 0 Then
            If value.Substring(0, ModificationTime.Length) = ModificationTime Then
                File.Move(CurrentFile, CurrentFile.Replace(RepPelronoInfo + "Last\", RepPelronoInfo))
                File.Move(CurrentPicFile, CurrentPicFile.Replace(RepPelronoSnapshot + "Last\", RepPelronoSnapshot))
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Produces the outputs for one object/aspect pair. It builds a sanitized file name, skips
    ''' unchanged aspects, rebuilds the system access adapter and the element, and computes a
    ''' display scale. It then composes a text report, hosts a viewer control in the canvas, starts
    ''' the delayed image capture and writes the encrypted report. Any exception inside the main Try
    ''' sets isDone and writes no report.
    ''' </summary>
    Public Sub GetGraphic(ByVal myObject As Afw.Interop.ABBObjectAutomationInterfaces.ABBObject, ByVal myAspect As Afw.Interop.ABBObjectAutomationInterfaces.ABBAspect, ByVal objectManager As IDisposableObjectManager, ByVal Code As String)

        Me.myObject = myObject
        Me.myAspect = myAspect
        Dim PropertyName As String = String.Empty
        Dim ValueString As String = String.Empty
        Dim indice As Integer
        Dim indiceProperty As Integer
        Dim indiceView As Integer
        Dim ItemHeaderWritten As Boolean
        Dim FileName As String = myObject.Name + "_" + myAspect.Name + "_" + myObject.id.ToString + "_" + myAspect.id.ToString + ".txt"
        ' Characters not allowed in Windows file names are replaced with "_". For example, object
        ' "Pump:1" with aspect "A/B" becomes "Pump_1_A_B_…". imageCaptureTimer_Tick repeats the
        ' same replacements so the PNG name matches.
        FileName = FileName.Replace("/", "_")
        FileName = FileName.Replace("\", "_")
        FileName = FileName.Replace(":", "_")
        FileName = FileName.Replace("*", "_")
        FileName = FileName.Replace("?", "_")
        FileName = FileName.Replace("""", "_")
        FileName = FileName.Replace(">", "_")
        FileName = FileName.Replace("<", "_")
        FileName = FileName.Replace("|", "_")


        ' HasChanged has already moved the existing files into place, so nothing else is needed
        ' for this aspect.
        If Not HasChanged(FileName) Then
            isDone = True
            Exit Sub
        End If

        myAspectRef = New ABB.xA.Core.AspectRef(myAspect.Object.id, myAspect.id)
        canvas.Children.Clear()
        iaspect = objectManager.AspectObjectsOperations.GetAspect(myAspectRef.ObjectId, myAspectRef.AspectId)
        ' The viewer control and adapter from a previous call are released first, because each
        ' call binds them to a different aspect.
        If Not graphicsViewerControl Is Nothing Then
            graphicsViewerControl.Dispose()
            graphicsViewerControl = Nothing
        End If

        If Not systemAccessAdapter Is Nothing Then
            systemAccessAdapter.Dispose()
            systemAccessAdapter = Nothing
        End If


        Try
            ' If this fails, the adapter stays Nothing. The report is still written further down,
            ' but no viewer is created and isDone is set instead of starting a capture.
            systemAccessAdapter = New SystemAccessAdapter(objectManager.Context, iaspect.Id, OperationalMode.ApplicationRuntime, Nothing)
        Catch ex As Exception
            MessageBox.Show("ABB System connection failed !")
            Exit Try
        End Try

        Try
            If Not elementStorage Is Nothing Then
                elementStorage.Dispose()
                elementStorage = Nothing
            End If

            If Not element Is Nothing Then
                element = Nothing
            End If

            ' A fresh ElementStorage is created for each call, and the element is loaded through
            ' it for the current aspect.
            elementStorage = New ElementStorage(objectManager)
            element = elementStorage.GetElement(iaspect)

            Dim ScreenWidth As Integer = My.Computer.Screen.Bounds.Width
            Dim ScreenHeight As Integer = My.Computer.Screen.Bounds.Height

            ' The scale is chosen in three steps, and the later limits override the earlier ones.
            ' First a narrow graphic is widened to 110, then the result is capped at the screen
            ' width, then at the screen height minus BarHeight. For example, width 50 gives 110/50
            ' = 2.2; width 4000 on a 1920 screen gives 0.48.
            _Ratio = 1

            If (element.Width * _Ratio) < MinimumGraphicWidth Then
                _Ratio = MinimumGraphicWidth / element.Width
            End If

            If (element.Width * _Ratio) > ScreenWidth Then
                _Ratio = ScreenWidth / element.Width
            End If

            If (element.Height * _Ratio) > (ScreenHeight - BarHeight) Then
                _Ratio = (ScreenHeight - BarHeight) / element.Height
            End If


            ' The canvas gets 8 extra units in each direction beyond the scaled graphic. The
            ' window itself is sized exactly to the scaled graphic.
            canvas.Width = element.Width * _Ratio + 8
            canvas.Height = (element.Height * _Ratio) + 8

            displayWidth = element.Width * _Ratio
            displayHeight = element.Height * _Ratio

            Me.Height = element.Height * _Ratio
            Me.Width = element.Width * _Ratio

            ' _RatioBack is chosen so that _Ratio times _RatioBack equals _Precision, so _Ratio
            ' leaves this step equal to _Precision. With Precision 2 and a ratio of 2.2,
            ' _RatioBack is about 0.909. CaptureScreenBitmap multiplies pixels and DPI by
            ' _RatioBack, so the PNG comes out at about element size times Precision.
            _RatioBack = _Precision / _Ratio
            _Ratio = _Ratio * _RatioBack

            ' These offsets position the viewbox when CaptureScreenBitmap arranges it, which
            ' shifts the captured content by the same amount.
            _OffsetX = -2.5
            _OffsetY = -13
            indice = 0
            ' The first line must keep the "Modification Date : " format, because HasChanged
            ' compares it against the aspect on later runs.
            ValueString = "Modification Date : " + myAspect.ModificationTime.ToString + Environment.NewLine
            ValueString = ValueString + "Object Name  :       " + myObject.Name + Environment.NewLine
            ValueString = ValueString + "Aspect Name  :       " + myAspect.Name + Environment.NewLine
            ValueString = ValueString + "Object ID    :       " + myObject.id.ToString + Environment.NewLine
            ValueString = ValueString + "Aspect ID    :       " + myAspect.id.ToString + Environment.NewLine
            ValueString = ValueString + "Aspect Type  :       " + myAspect.AspectCategory.Name + Environment.NewLine
            ValueString = ValueString + "Custom View  :       " + (element.GetCustomViewSelection.GetPresentation(True, True, False, True)) + Environment.NewLine
            ValueString = ValueString + "Resize Mode  :       " + (element.PresentationMode.ToString + Environment.NewLine)
            ValueString = ValueString + "Object Aware :       " + (element.ObjectAware.ToString + Environment.NewLine)
            ValueString = ValueString + "Width        :       " + (element.Width.ToString + Environment.NewLine)
            ValueString = ValueString + "Height       :       " + (element.Height.ToString + Environment.NewLine)
            ValueString = ValueString + "Ratio        :       " + (_Ratio.ToString + Environment.NewLine)
            ' Offset X and Offset Y are written as fixed values, independent of the _OffsetX and
            ' _OffsetY fields set above.
            ValueString = ValueString + "Offset X     :       " + ("0" + Environment.NewLine)
            ValueString = ValueString + "Offset Y     :       " + ((22.0).ToString + Environment.NewLine)

            ValueString = ValueString + "Version      :       " + ("PG2 (11)" + Environment.NewLine)
            ValueString = ValueString + Environment.NewLine


            indice = 0
            ' Each expression variable is listed as "ev::Name=Expression", in index order.
            If element.ExpressionVariables.Count > 0 Then
                ValueString = ValueString + Environment.NewLine
                While indice < element.ExpressionVariables.Count

                    ValueString = ValueString + "ev::" + element.ExpressionVariables(indice).Name + "=" + element.ExpressionVariables(indice).Expression.GetPresentation(True, True, False, True) + Environment.NewLine
                    indice = indice + 1
                End While
            End If
            ' Each view is selected in turn so GraphicItems reflects that view. Every item in the
            ' view is cast to DynamicPropertiesItem and its properties are listed as
            ' "Item.Property=Value".
            For indiceView = 0 To element.NumberOfViews - 1
                element.CurrentView = indiceView
                ValueString = ValueString + Environment.NewLine
                ValueString = ValueString + "***************** Current View :       " + (element.CurrentView.ToString + Environment.NewLine)

                indice = 0

                While indice < element.GraphicItems.Count
                    indiceProperty = 0

                    ItemHeaderWritten = False
                    While indiceProperty < CType(element.GraphicItems(indice), DynamicPropertiesItem).Properties.Count
                        PropertyName = CType(element.GraphicItems(indice), DynamicPropertiesItem).Properties.Item(indiceProperty).Name
                        ' The "Item.AspectType=TypeName" header is written once, before the item's
                        ' first property. An item with no properties therefore produces no lines
                        ' at all.
                        If ItemHeaderWritten = False Then
                            ValueString = ValueString + Environment.NewLine
                            ItemHeaderWritten = True
                            ValueString = ValueString + CType(element.GraphicItems(indice), DynamicPropertiesItem).Name + ".AspectType=" + CType(element.GraphicItems(indice), DynamicPropertiesItem).TypeName + Environment.NewLine
                        End If

                        ' A property whose value presentation throws is left out silently, and the
                        ' remaining properties are still listed.
                        Try
                            ValueString = ValueString + CType(element.GraphicItems(indice), DynamicPropertiesItem).Name + "." + PropertyName + "=" + CType(element.GraphicItems(indice), DynamicPropertiesItem).Properties.Item(indiceProperty).Value.GetPresentation(True, True, False, True) + Environment.NewLine
                        Catch ex As Exception
                        End Try
                        indiceProperty = indiceProperty + 1
                    End While
                    indice = indice + 1
                End While
            Next

            ' Puts the element back on its first view after the listing loop has stepped through
            ' all views.
            element.CurrentView = 0


            ' Fixed footer lines, appended after the property listing in each report.
            ValueString = ValueString + Environment.NewLine
            ValueString = ValueString + "SAMPLE AUTOMATION CO" + Environment.NewLine
            ValueString = ValueString + "100 SAMPLE AVENUE SPRINGFIELD" + Environment.NewLine
            ValueString = ValueString + "TEL (555) 010-0100" + Environment.NewLine
            ValueString = ValueString + "DCS MIGRATION SPECIALISTS" + Environment.NewLine

            ' Without an adapter there is no viewer to capture, so the window is marked done here
            ' and only the text report is produced.
            If systemAccessAdapter Is Nothing Then
                isDone = True
            Else
                Dim ViewerFactory As New Snapshot.GraphicsViewerControlFactory

                If (myAspect.AspectCategory.Name = "Generic Element PG2") Or (Code = "2-2") Or (Code = "0-2") Or (Code = "2-0") Then
                    ViewerFactory.GetGraphicsViewerControl(systemAccessAdapter, graphicsViewerControl, elementId, AddressOf OnDisplayMessage)
                Else
                    ViewerFactory.GetGraphicsViewerControl(systemAccessAdapter, graphicsViewerControl, elementReference, AddressOf OnDisplayMessage)
                End If

            End If

            ' The control is set up in a fixed order: it is attached to this host, sized to the
            ' window and capped at the scaled display size. It then replaces anything left on the
            ' canvas and is placed at the canvas origin.
            If Not graphicsViewerControl Is Nothing Then

                ' errorString is initialized empty, and no method in this class assigns it.
                If (errorString = String.Empty) Then

                    graphicsViewerControl.ActionTopOfTabs()
                    ' basic setup of the host
                    graphicsViewerControl.SetHost(Me)
                    ' basic setup of the display area
                    graphicsViewerControl.Margin = New Thickness(0)
                    ' resize the control to fit the host window
                    graphicsViewerControl.Resize(New Size(Width, Height))
                    graphicsViewerControl.MaxWidth = displayWidth
                    graphicsViewerControl.MaxHeight = displayHeight
                    graphicsViewerControl.Background = System.Windows.Media.Brushes.LightGray

                    canvas.Children.Clear()
                    canvas.Children.Add(graphicsViewerControl)

                    Canvas.SetLeft(graphicsViewerControl, 0)

                    Canvas.SetTop(graphicsViewerControl, 0)
                    ' The label sits just below the graphic at top = displayHeight. That space is
                    ' inside the capture because displayHeight is increased by BarHeight next.
                    If displayWidth > MinimumPelronoWidth Then
                        Dim WatermarkLabel As System.Windows.Controls.Label = New System.Windows.Controls.Label()

                        WatermarkLabel.Background = System.Windows.Media.Brushes.Transparent
                        WatermarkLabel.Padding = New Thickness(0)
                        WatermarkLabel.FontSize = 13
                        WatermarkLabel.Height = 25
                        WatermarkLabel.Foreground = System.Windows.Media.Brushes.Blue

                        WatermarkLabel.Content = "SAMPLE AUTOMATION CO - (555) 010-0100 - " + Email

                        Canvas.SetLeft(WatermarkLabel, 10)

                        Canvas.SetTop(WatermarkLabel, displayHeight)

                        canvas.Children.Add(WatermarkLabel)

                    End If
                    ' The capture area grows by BarHeight (44) in height and by 2 in width. A 110
                    ' x 88 graphic is therefore captured as 112 x 132 units.
                    displayHeight = displayHeight + BarHeight
                    displayWidth = displayWidth + 2
                    ' Only starts a timer; the PNG is written three seconds later in
                    ' imageCaptureTimer_Tick, which then sets isDone.
                    Me.InitiateImageCapture()
                Else
                    isDone = True
                End If
            End If

            ' The report is written under RepPelronoInfo itself, not its "Last\" subfolder, and
            ' overwrites any file of the same name. The text is Base64 output from Encrypter,
            ' written with a trailing newline.
            FileName = RepPelronoInfo & FileName
            Dim file As StreamWriter = New StreamWriter(FileName, False)
            ValueString = New Snapshot.Encrypter(password).EncryptData(ValueString)
            file.WriteLine(ValueString)
            file.Close()
            file.Dispose()

        Catch ex As Exception
            isDone = True
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Reads the whole file and passes it to Encrypter.DecryptData with the given password. The
    ''' trailing newline written by GetGraphic is harmless, because Convert.FromBase64String skips
    ''' white space.
    ''' </summary>
    Public Function Decrypt(ByVal f As String, ByVal password As String) As String

        Dim file As StreamReader
        file = New StreamReader(f)

        Dim Value As String = file.ReadToEnd()
        file.Close()
        file.Dispose()
        Dim SnpEncrypter As New Snapshot.Encrypter(password)

        Try
            Decrypt = SnpEncrypter.DecryptData(Value)
        Catch ex As System.Security.Cryptography.CryptographicException
            Decrypt = "The data could not be decrypted with the password."
        End Try


    End Function

    ''' <summary>
    ''' Captures the panel through an XPS round trip. The panel is written into an in-memory XPS
    ''' package, and the visual of page 0 is taken back out and rendered to a bitmap. If any step
    ''' fails, bitmapSource becomes Nothing.
    ''' </summary>
    Private Sub CaptureScreenBitmap(ByVal panel As Panel)

        Const uriString As String = "memorystream://out.xps"
        Dim packageUri As Uri = New Uri(uriString)

        Try
            Using xpsStream As New MemoryStream()
                Dim package As Package = Package.Open(xpsStream, FileMode.CreateNew, FileAccess.ReadWrite)
                ' PackageStore maps the URI to the in-memory package so XpsDocument can open it by
                ' name. AddPackage rejects a URI that is already registered, which is why the
                ' Finally block always removes it.
                PackageStore.AddPackage(packageUri, package)
                Using doc As XpsDocument = New XpsDocument(package, CompressionOption.Maximum, uriString)
                    Dim visual As Visual = PrintToVisual(doc, panel)
                    ' The capture size comes from displayWidth and displayHeight, which already
                    ' include the added bar and margin.
                    bitmapSource = CaptureScreenBitmap(visual, displayWidth, displayHeight)
                End Using
            End Using
        Catch ex As Exception
            bitmapSource = Nothing
        Finally
            If PackageStore.GetPackage(packageUri) IsNot Nothing Then
                PackageStore.RemovePackage(packageUri)
            End If
        End Try

    End Sub
    Private _OffsetX As Double
    Private _OffsetY As Double
    Private _Ratio As Double
    Private _RatioBack As Double
    ''' <summary>
    ''' Height reserved below the graphic. It is subtracted from the screen height when fitting and
    ''' added to the capture height for the watermark.
    ''' </summary>
    Private Const BarHeight As Double = 44
    Private _Precision As Integer
    ''' <summary>
    ''' Renders a visual into a Pbgra32 bitmap whose pixel size and DPI are both scaled by
    ''' _RatioBack. The output therefore keeps the requested size in device-independent units, but
    ''' at a pixel density of _Precision per display unit. Returns Nothing for a Nothing visual, and
    ''' also when either dimension is zero or negative.
    ''' </summary>
    Private Function CaptureScreenBitmap(ByVal visual As Visual, ByVal width As Double, ByVal height As Double) As BitmapSource

        Try

            If visual Is Nothing Then
                Return Nothing
            End If
            Dim renderTargetBitmap As RenderTargetBitmap = Nothing
            If width > 0 AndAlso height > 0 Then
                renderTargetBitmap = New RenderTargetBitmap(Convert.ToInt32(width * _RatioBack), Convert.ToInt32(height * _RatioBack), (96 * _RatioBack), (96 * _RatioBack), PixelFormats.Pbgra32)
                ' needed otherwise the image output is black
                Dim cp As ContentPresenter = New ContentPresenter()
                cp.Content = visual
                cp.Margin = New Thickness(0)
                Dim vb As Viewbox = New Viewbox()
                vb.Child = cp
                vb.Stretch = Stretch.None
                ' The page visual comes from the XPS document and is not in a live window, so
                ' Measure, Arrange and UpdateLayout must run before Render to give it a laid-out
                ' size.
                vb.Measure(New Size(width, height))
                vb.Arrange(New Rect(_OffsetX, _OffsetY, width, height))
                vb.UpdateLayout()
                renderTargetBitmap.Render(vb)
            End If
            Return renderTargetBitmap

        Catch ex As Exception
            Throw New Exception(ex.ToString())
        End Try

    End Function
    Public Function HostWindow() As Window
        Return Window.GetWindow(Me)
    End Function

    ''' <summary>
    ''' Releases the element storage, canvas, viewer control and system access adapter, then closes
    ''' the window. The canvas reference is cleared here, so GetGraphic and the capture tick cannot
    ''' run afterwards.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not elementStorage Is Nothing Then
            elementStorage.Dispose()
            elementStorage = Nothing
        End If

        If Not element Is Nothing Then
            element = Nothing
        End If

        If Not (canvas Is Nothing) Then
            canvas.Children.Clear()
            canvas = Nothing

        End If

        If Not graphicsViewerControl Is Nothing Then
            graphicsViewerControl.Dispose()
            graphicsViewerControl = Nothing
        End If

        If Not systemAccessAdapter Is Nothing Then
            systemAccessAdapter.Dispose()
            systemAccessAdapter = Nothing
        End If



        Me.Close()

    End Sub

    ''' <summary>
    ''' Runs once per capture. It renders the canvas, stops and unhooks the timer so it does not
    ''' fire again, then saves bitmapSource as PNG under RepPelronoSnapshot. A failed capture or
    ''' file write is swallowed, and isDone is still set.
    ''' </summary>
    Private Sub imageCaptureTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)

        CaptureScreenBitmap(canvas)

        imageCaptureTimer.Stop()
        imageCaptureTimer.IsEnabled = False

        RemoveHandler imageCaptureTimer.Tick, AddressOf imageCaptureTimer_Tick

        Dim encoder As BitmapEncoder = New PngBitmapEncoder
        Try
            ' Same name construction and replacements as in GetGraphic, with ".png" in place of
            ' ".txt", so both outputs share a base name.
            Dim FileName As String = myObject.Name + "_" + myAspect.Name + "_" + myObject.id.ToString + "_" + myAspect.id.ToString + ".png"
            FileName = FileName.Replace("/", "_")
            FileName = FileName.Replace("\", "_")
            FileName = FileName.Replace(":", "_")
            FileName = FileName.Replace("*", "_")
            FileName = FileName.Replace("?", "_")
            FileName = FileName.Replace("""", "_")
            FileName = FileName.Replace(">", "_")
            FileName = FileName.Replace("<", "_")
            FileName = FileName.Replace("|", "_")


            FileName = RepPelronoSnapshot & FileName
            encoder.Frames.Add(BitmapFrame.Create(bitmapSource))
            ' FileMode.Create overwrites an existing PNG of the same name.
            Dim fs As New FileStream(FileName, FileMode.Create)
            encoder.Save(fs)
            fs.Close()
            fs.Dispose()
        Catch ex As Exception
        End Try
        isDone = True

    End Sub

    ' Time out timer initialized for the display of element graphic within the SnapshotWindow
    Private Sub InitiateImageCapture()

        ' A timer left from an earlier call is stopped before a new one is created.
        If Not imageCaptureTimer Is Nothing Then
            imageCaptureTimer.IsEnabled = False
            imageCaptureTimer.Stop()
            imageCaptureTimer = Nothing
        End If

        imageCaptureTimer = New DispatcherTimer()
        AddHandler imageCaptureTimer.Tick, AddressOf imageCaptureTimer_Tick

        ' This is a fairly arbitrary value
        imageCaptureTimer.Interval = New TimeSpan(0, 0, 0, 3, 0)

        imageCaptureTimer.Start()
    End Sub

    ''' <summary>
    ''' Handed to the viewer control as its DisplayMessage callback; incoming messages are ignored.
    ''' </summary>
    Private Sub OnDisplayMessage(ByVal type As DisplayMessageType, ByVal messageHeader As String, ByVal messageBody As String, ByVal referenceToolEnabled As Boolean, ByVal builderEnabled As Boolean)
    End Sub
    ''' <summary>
    ''' Writes the element into the XPS document and returns the visual of its first page only. Any
    ''' failure is rethrown as a plain Exception carrying the original text.
    ''' </summary>
    Private Function PrintToVisual(ByVal doc As XpsDocument, ByVal element As UIElement) As Visual
        Try

            Dim xpsdw As XpsDocumentWriter = XpsDocument.CreateXpsDocumentWriter(doc)
            xpsdw.Write(element)
            Return doc.GetFixedDocumentSequence().DocumentPaginator.GetPage(0).Visual
        Catch ex As Exception
            Throw New Exception(ex.ToString())
        End Try

    End Function

    ''' <summary>
    ''' These members answer the viewer control's host queries. Screen coordinates come from the
    ''' window, and the state checks return fixed values: always active, visible, and not minimized.
    ''' </summary>
    Public Function ToScreenCoordinates(ByVal p As Point) As Point Implements IViewPanelHost.ToScreenCoordinates
        Return PointToScreen(p)
    End Function
    Public Function IsActiveForm() As Boolean
        Return True
    End Function
    Public Function IsIconic() As Boolean
        Return False
    End Function
    Public Function IsVisible() As Boolean
        Return True
    End Function


End Class


''' <summary>
''' Encrypts strings with TripleDES and encodes the result as Base64. The key is derived from a
''' password by hashing. The same password must be used to write a report and read it back.
''' </summary>
Friend NotInheritable Class Encrypter

    Private TripleDes As New TripleDESCryptoServiceProvider

    Protected Friend Sub New(ByVal key As String)
        ' Initialize the crypto provider.
        TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
        ' The 64-bit block size gives an 8-byte IV, taken from the first 8 bytes of the hash.
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)

    End Sub

    ''' <summary>
    ''' Hashes the UTF-16 bytes of the text with SHA-1, then resizes the 20-byte hash to length
    ''' bytes. ReDim Preserve drops bytes beyond the length, or appends zero bytes up to it.
    ''' </summary>
    Protected Friend Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()

        Dim sha1 As New SHA1CryptoServiceProvider
        Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = sha1.ComputeHash(keyBytes)

        ' Truncate or pad the hash.
        ReDim Preserve hash(length - 1)
        Return hash

    End Function

    ''' <summary>
    ''' Encodes the text as UTF-16 and encrypts it through a CryptoStream over memory.
    ''' FlushFinalBlock writes the final padded block before the bytes are read back and converted
    ''' to Base64.
    ''' </summary>
    Protected Friend Function EncryptData(ByVal plaintext As String) As String
        Dim plaintextBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(plaintext)
        Dim ms As New System.IO.MemoryStream()
        Dim encStream As New CryptoStream(ms, TripleDes.CreateEncryptor(), CryptoStreamMode.Write)
        encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
        encStream.FlushFinalBlock()
        Return Convert.ToBase64String(ms.ToArray)
    End Function


    ''' <summary>
    ''' Reverses EncryptData: Base64 decode, decrypt, then UTF-16 decode. Any failure returns an
    ''' empty string instead of throwing, such as bad Base64, a wrong key or invalid padding.
    ''' </summary>
    Protected Friend Function DecryptData(ByVal encryptedtext As String) As String
        Try


            Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)
            Dim ms As New System.IO.MemoryStream()
            Dim decStream As New CryptoStream(ms, TripleDes.CreateDecryptor(), CryptoStreamMode.Write)

            decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
            decStream.FlushFinalBlock()
            Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
