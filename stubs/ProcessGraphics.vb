' Stand-in for the host control system's process-graphics library: it holds no graphic elements and
' draws nothing, so that the program's capture code compiles and runs against it.
Imports System.Windows
Imports ABB.xA.Core
Imports ABB.xA.Core.AspectObjects

Namespace ABB.xA.ProcessGraphics

    Public Enum OperationalMode
        ApplicationRuntime
    End Enum

    Public Enum DisplayMessageType
        Information
    End Enum

    Public Delegate Sub DisplayMessage(ByVal type As DisplayMessageType, ByVal messageHeader As String, ByVal messageBody As String, ByVal referenceToolEnabled As Boolean, ByVal builderEnabled As Boolean)

    Public Interface IElementInstanceReference
    End Interface

    Public Interface IGenericElementId
    End Interface

    Public Interface IViewPanelHost
        Function ToScreenCoordinates(ByVal p As Point) As Point
    End Interface

    Public Interface IExpression
        Function GetPresentation(ByVal a As Boolean, ByVal b As Boolean, ByVal c As Boolean, ByVal d As Boolean) As String
    End Interface

    Public Interface IExpressionVariable
        ReadOnly Property Name As String
        ReadOnly Property Expression As IExpression
    End Interface

    Public Interface IProperty
        ReadOnly Property Name As String
        ReadOnly Property Value As IExpression
    End Interface

    Public Interface DynamicPropertiesItem
        ReadOnly Property Name As String
        ReadOnly Property TypeName As String
        ReadOnly Property Properties As IList(Of IProperty)
    End Interface

    Public Interface Element
        ReadOnly Property Width As Double
        ReadOnly Property Height As Double
        Function GetCustomViewSelection() As IExpression
        ReadOnly Property PresentationMode As String
        ReadOnly Property ObjectAware As Boolean
        ReadOnly Property ExpressionVariables As IList(Of IExpressionVariable)
        ReadOnly Property NumberOfViews As Integer
        Property CurrentView As Integer
        ReadOnly Property GraphicItems As IList
    End Interface

    Public Class ElementStorage
        Implements IDisposable

        Public Sub New(ByVal objectManager As IDisposableObjectManager)
        End Sub

        Public Function GetElement(ByVal aspect As IAspect) As Element
            Throw New ArgumentException("No graphic element for aspect " & aspect.Id.ToString() & ".")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    ''' <summary>
    ''' An empty control where the host would draw the element.
    ''' </summary>
    Public Class GraphicsViewerControl
        Inherits Controls.Control
        Implements IDisposable

        Public Sub New(ByVal adapter As SystemAccess.SystemAccessAdapter, ByVal elementReference As IElementInstanceReference, ByVal options As Object, ByVal displayMessage As DisplayMessage)
        End Sub

        Public Sub New(ByVal adapter As SystemAccess.SystemAccessAdapter, ByVal elementId As IGenericElementId, ByVal options As Object, ByVal displayMessage As DisplayMessage)
        End Sub

        Public Sub ActionTopOfTabs()
        End Sub

        Public Sub SetHost(ByVal host As IViewPanelHost)
        End Sub

        Public Sub Resize(ByVal size As Size)
            Width = size.Width
            Height = size.Height
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace

Namespace ABB.xA.ProcessGraphics.SystemAccess

    Public Class SystemAccessAdapter
        Implements IDisposable

        Public Sub New(ByVal context As Object, ByVal aspectId As Guid, ByVal mode As OperationalMode, ByVal options As Object)
        End Sub

        ''' <summary>
        ''' The stand-in holds no element to refer to.
        ''' </summary>
        Public Function CreateElementReference() As Object
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
