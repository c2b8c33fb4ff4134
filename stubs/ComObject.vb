' Stand-in for SolidWorks (not SolidWorks itself): makes the stand-in's objects COM objects for
' Mono, so that the add-in's Marshal.ReleaseComObject calls on them work as they do on SolidWorks'.
Namespace SolidWorks.Interop.sldworks

    ''' <summary>
    ''' Base of every object the add-in releases. Mono treats a class that derives from a ComImport
    ''' class as a COM object; each concrete class calls ComObject.Register from its own Shared Sub New.
    ''' </summary>
    <ComImport(), Guid("0f6d2b7e-5c1a-4e83-9b2d-7a4c1e9f3d58")>
    Public Class ComBase
    End Class

    ''' <summary>The plain object behind each stand-in object.</summary>
    <ComVisible(True)>
    Public Class ComInner
    End Class

    ''' <summary>
    ''' Under Mono, Me inside a stand-in object's method is not the same reference as the object its
    ''' callers hold, so objects are told apart by the serial number that NextId gives each.
    ''' </summary>
    Friend Module ComObject
        Private _lastId As Integer

        Function NextId() As Integer
            Return Threading.Interlocked.Increment(_lastId)
        End Function

        ''' <summary>The item after the one that matches, or Nothing when none matches or it is the last.</summary>
        Function ItemAfter(Of T As Class)(ByVal items As List(Of T), ByVal match As Predicate(Of T)) As T
            Dim index As Integer = items.FindIndex(match)
            Return If(index >= 0 AndAlso index + 1 < items.Count, items(index + 1), Nothing)
        End Function

        Sub Register()
            ExtensibleClassFactory.RegisterObjectCreationCallback(Function(aggregator) Marshal.GetIUnknownForObject(New ComInner()))
        End Sub
    End Module

End Namespace
