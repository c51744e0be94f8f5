' Stand-in for the host control system's object automation interfaces: a system with no aspect
' categories, so that the program starts and finds nothing to capture.
Namespace Afw.Interop.ABBObjectAutomationInterfaces

    Public Interface ABBSystems
        Function DefaultSystem() As ABBSystem
    End Interface

    Public Class ABBSystemsClass
        Implements ABBSystems

        Public Function DefaultSystem() As ABBSystem Implements ABBSystems.DefaultSystem
            Return New ABBSystem
        End Function

    End Class

    Public Class ABBSystem
        Public ReadOnly Property AspectCategories As New ABBAspectCategories
    End Class

    Public Class ABBAspectCategories

        ''' <summary>
        ''' Gives a category by name or by braced GUID; the stand-in system holds none.
        ''' </summary>
        Public Function AspectCategory(ByVal key As String) As ABBAspectCategory
            Throw New ArgumentException("Aspect category " & key & " not found.")
        End Function

    End Class

    Public Interface ABBAspectCategory
        ReadOnly Property Name As String
        ReadOnly Property Aspects As ABBAspects
    End Interface

    Public Interface ABBAspects
        Sub IncludeInheritedAspects(ByVal include As Boolean)
        ReadOnly Property Count As Integer
        Function Aspect(ByVal index As Integer) As ABBAspect
    End Interface

    Public Interface ABBAspect
        ReadOnly Property [Object] As ABBObject
        ReadOnly Property Name As String
        ReadOnly Property id As Guid
        ReadOnly Property AspectCategory As ABBAspectCategory
        ReadOnly Property ModificationTime As Date
    End Interface

    Public Interface ABBObject
        ReadOnly Property Name As String
        ReadOnly Property id As Guid
    End Interface

End Namespace
