' Stand-in for SolidWorks (not SolidWorks itself): a feature of a part, its display dimensions and
' their dimensions. A rename to a name that another feature of the part, or another dimension of
' the same feature, holds (case ignored) does not take.
Namespace SolidWorks.Interop.sldworks

    Public Class Feature
        Inherits ComBase

        Shared Sub New()
            ComObject.Register()
        End Sub

        Private ReadOnly _id As Integer = ComObject.NextId()
        Private ReadOnly _part As PartDoc
        Private _name As String
        Private ReadOnly _typeName As String
        ''' <summary>The feature this one was first put under, if any.</summary>
        Private _parent As Feature
        Private ReadOnly _subFeatures As New List(Of Feature)
        Private ReadOnly _displayDimensions As New List(Of DisplayDimension)

        Friend Sub New(ByVal part As PartDoc, ByVal name As String, ByVal typeName As String)
            _part = part
            _name = name
            _typeName = typeName
        End Sub

        Friend Function Id() As Integer
            Return _id
        End Function

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                If value = _name OrElse _part.IsFeatureNameTaken(value, Me) Then
                    Return
                End If
                _name = value
                _part.MarkChanged()
            End Set
        End Property

        Public Function GetTypeName2() As String
            Return _typeName
        End Function

        Public Function GetNextFeature() As Object
            Return _part.FeatureAfter(Me)
        End Function

        Public Function GetFirstSubFeature() As Object
            Return If(_subFeatures.Count > 0, _subFeatures(0), Nothing)
        End Function

        Public Function GetNextSubFeature() As Object
            Return If(_parent Is Nothing, Nothing, _parent.SubFeatureAfter(Me))
        End Function

        Public Function GetFirstDisplayDimension() As Object
            Return If(_displayDimensions.Count > 0, _displayDimensions(0), Nothing)
        End Function

        Public Function GetNextDisplayDimension(ByVal DisplayDim As Object) As Object
            Return ComObject.ItemAfter(_displayDimensions, Function(d) d.Id() = CType(DisplayDim, DisplayDimension).Id())
        End Function

        ''' <summary>The dimension of this feature by its name, case ignored.</summary>
        Public Function Parameter(ByVal Name As String) As Object
            Return FindDimension(Name)
        End Function

        Friend Sub AddDimension(ByVal name As String)
            _displayDimensions.Add(New DisplayDimension(New Dimension(Me, name)))
        End Sub

        Friend Sub AddSubFeature(ByVal subFeature As Feature)
            _subFeatures.Add(subFeature)
            subFeature.SetParent(Me)
        End Sub

        Friend Sub SetParent(ByVal parent As Feature)
            If _parent Is Nothing Then
                _parent = parent
            End If
        End Sub

        Friend Function SubFeatureAfter(ByVal subFeature As Feature) As Feature
            Return ComObject.ItemAfter(_subFeatures, Function(f) f.Id() = subFeature.Id())
        End Function

        Friend Function IsDimensionNameTaken(ByVal name As String, ByVal except As Dimension) As Boolean
            Dim holder As Dimension = FindDimension(name)
            Return holder IsNot Nothing AndAlso holder.Id() <> except.Id()
        End Function

        Friend Function PartTitle() As String
            Return _part.Title()
        End Function

        Friend Sub MarkChanged()
            _part.MarkChanged()
        End Sub

        Private Function FindDimension(ByVal name As String) As Dimension
            For Each disp As DisplayDimension In _displayDimensions
                Dim dimension As Dimension = disp.GetDimension2(0)
                If String.Equals(dimension.Name, name, StringComparison.OrdinalIgnoreCase) Then
                    Return dimension
                End If
            Next
            Return Nothing
        End Function
    End Class

    Public Class DisplayDimension
        Inherits ComBase

        Shared Sub New()
            ComObject.Register()
        End Sub

        Private ReadOnly _id As Integer = ComObject.NextId()
        Private ReadOnly _dimension As Dimension

        Friend Sub New(ByVal dimension As Dimension)
            _dimension = dimension
        End Sub

        Friend Function Id() As Integer
            Return _id
        End Function

        ''' <summary>
        ''' Index is ignored in this stub, which gives the same single dimension for every index. In
        ''' SolidWorks, the index picks one of the dimensions that a display dimension holds.
        ''' </summary>
        Public Function GetDimension2(ByVal Index As Integer) As Dimension
            Return _dimension
        End Function
    End Class

    Public Class Dimension
        Inherits ComBase

        Shared Sub New()
            ComObject.Register()
        End Sub

        Private ReadOnly _id As Integer = ComObject.NextId()
        Private ReadOnly _feature As Feature
        Private _name As String

        Friend Sub New(ByVal feature As Feature, ByVal name As String)
            _feature = feature
            _name = name
        End Sub

        Friend Function Id() As Integer
            Return _id
        End Function

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                If value = _name OrElse _feature.IsDimensionNameTaken(value, Me) Then
                    Return
                End If
                _name = value
                _feature.MarkChanged()
            End Set
        End Property

        ''' <summary>"name@feature@part".</summary>
        Public ReadOnly Property FullName As String
            Get
                Return _name & "@" & _feature.Name & "@" & _feature.PartTitle()
            End Get
        End Property
    End Class

End Namespace
