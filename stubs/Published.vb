' Stand-in for SolidWorks (not SolidWorks itself): the interface, enumeration and attribute that an
' add-in is declared with.
Namespace SolidWorks.Interop.swpublished

    ''' <summary>What SolidWorks calls on an add-in when it loads and unloads it.</summary>
    Public Interface SwAddin
        Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean
        Function DisconnectFromSW() As Boolean
    End Interface

End Namespace

Namespace SolidWorks.Interop.swconst

    Public Enum swDocumentTypes_e
        swDocNONE = 0
        swDocPART = 1
    End Enum

End Namespace

Namespace SolidWorksTools

    ''' <summary>Description, title and start-up flag that an add-in's COM registration writes.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class SwAddinAttribute
        Inherits Attribute

        Public Property Description As String
        Public Property Title As String
        Public Property LoadAtStartup As Boolean
    End Class

End Namespace
