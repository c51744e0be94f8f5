' Stand-in for the host control system's core object manager library: its objects hold no aspects.
Namespace ABB.xA.Core

    Public Class System800xA

        Public Shared ReadOnly Property GetCurrent As New System800xA

    End Class

    Public Interface IDisposableObjectManager
        Inherits IDisposable
        ReadOnly Property AspectObjectsOperations As AspectObjectsOperations
        ReadOnly Property Context As System800xA
    End Interface

    Public Class ObjectManagerFactory

        Public Shared Function CreateObjectManager(ByVal context As System800xA) As IDisposableObjectManager
            Return New ObjectManager(context)
        End Function

        Private Class ObjectManager
            Implements IDisposableObjectManager

            Public Sub New(ByVal context As System800xA)
                Me.Context = context
            End Sub

            Public ReadOnly Property AspectObjectsOperations As New AspectObjectsOperations Implements IDisposableObjectManager.AspectObjectsOperations
            Public ReadOnly Property Context As System800xA Implements IDisposableObjectManager.Context

            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub

        End Class

    End Class

    Public Class AspectObjectsOperations

        Public Function GetAspect(ByVal objectId As Guid, ByVal aspectId As Guid) As AspectObjects.IAspect
            Throw New ArgumentException("Aspect " & aspectId.ToString() & " of object " & objectId.ToString() & " not found.")
        End Function

    End Class

    Public Class AspectRef

        Public Sub New(ByVal objectId As Guid, ByVal aspectId As Guid)
            Me.ObjectId = objectId
            Me.AspectId = aspectId
        End Sub

        Public ReadOnly Property ObjectId As Guid
        Public ReadOnly Property AspectId As Guid

    End Class

End Namespace

Namespace ABB.xA.Core.AspectObjects

    Public Interface IAspect
        ReadOnly Property Id As Guid
    End Interface

End Namespace
