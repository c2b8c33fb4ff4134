' Stand-in for SolidWorks (not SolidWorks itself): a part document read from and saved to a small
' text file, one feature a line:
'   name|type|dimension name|dimension name...
' Two leading spaces per level make a line a sub-feature of the line above it one level up. A line
' with a name alone is a feature defined on an earlier line, standing here again, as an absorbed
' sketch stands both at the top level and under its extrusion. Blank lines and lines that start
' with # are skipped.
Imports System.IO

Namespace SolidWorks.Interop.sldworks

    Public MustInherit Class ModelDoc2
        Inherits ComBase

        Public MustOverride Function FirstFeature() As Object
        Public MustOverride Function GetSaveFlag() As Boolean
        Public MustOverride Function Save3(ByVal Options As Integer, ByRef Errors As Integer, ByRef Warnings As Integer) As Boolean
    End Class

    Public Class PartDoc
        Inherits ModelDoc2

        Shared Sub New()
            ComObject.Register()
        End Sub

        Private ReadOnly _fileName As String
        ''' <summary>The top-level features in tree order.</summary>
        Private ReadOnly _features As New List(Of Feature)
        ''' <summary>Every feature once, nested ones included.</summary>
        Private ReadOnly _allFeatures As New List(Of Feature)
        Private _changed As Boolean

        Friend Sub New(ByVal fileName As String)
            _fileName = fileName
            Dim parents As New List(Of Feature)
            For Each line As String In File.ReadAllLines(fileName)
                Dim text As String = line.TrimStart(" "c)
                If text.Length = 0 OrElse text.StartsWith("#") Then
                    Continue For
                End If
                Dim level As Integer = (line.Length - text.Length) \ 2
                If level > parents.Count Then
                    Throw New FormatException("Indented too deep: " & line)
                End If

                Dim fields() As String = text.Split("|"c)
                Dim feat As Feature
                If fields.Length = 1 Then
                    feat = FindFeature(fields(0))
                    If feat Is Nothing Then
                        Throw New FormatException("No feature defined above by this name: " & line)
                    End If
                Else
                    feat = New Feature(Me, fields(0), fields(1))
                    For i As Integer = 2 To fields.Length - 1
                        feat.AddDimension(fields(i))
                    Next
                    _allFeatures.Add(feat)
                End If

                If level = 0 Then
                    _features.Add(feat)
                Else
                    parents(level - 1).AddSubFeature(feat)
                End If
                parents.RemoveRange(level, parents.Count - level)
                parents.Add(feat)
            Next
        End Sub

        Public Overrides Function FirstFeature() As Object
            Return If(_features.Count > 0, _features(0), Nothing)
        End Function

        ''' <summary>Finds a feature by its name, case ignored, nested features too.</summary>
        Public Function FeatureByName(ByVal Name As String) As Object
            Return FindFeature(Name)
        End Function

        Public Overrides Function GetSaveFlag() As Boolean
            Return _changed
        End Function

        ''' <summary>Writes the part back to its file.</summary>
        Public Overrides Function Save3(ByVal Options As Integer, ByRef Errors As Integer, ByRef Warnings As Integer) As Boolean
            Dim lines As New List(Of String)
            Dim written As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each feat As Feature In _features
                WriteFeature(feat, 0, lines, written)
            Next
            File.WriteAllLines(_fileName, lines)
            _changed = False
            Errors = 0
            Warnings = 0
            Return True
        End Function

        Private Sub WriteFeature(ByVal feat As Feature, ByVal level As Integer, ByVal lines As List(Of String), ByVal written As HashSet(Of String))
            Dim indent As New String(" "c, level * 2)
            If Not written.Add(feat.Name) Then
                lines.Add(indent & feat.Name)
                Return
            End If
            Dim fields As New List(Of String) From {feat.Name, feat.GetTypeName2()}
            Dim disp As DisplayDimension = CType(feat.GetFirstDisplayDimension(), DisplayDimension)
            Do Until disp Is Nothing
                fields.Add(disp.GetDimension2(0).Name)
                disp = CType(feat.GetNextDisplayDimension(disp), DisplayDimension)
            Loop
            lines.Add(indent & String.Join("|", fields))
            Dim subFeat As Feature = CType(feat.GetFirstSubFeature(), Feature)
            Do Until subFeat Is Nothing
                WriteFeature(subFeat, level + 1, lines, written)
                subFeat = CType(subFeat.GetNextSubFeature(), Feature)
            Loop
        End Sub

        Private Function FindFeature(ByVal name As String) As Feature
            Return _allFeatures.Find(Function(feat) String.Equals(feat.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function IsFeatureNameTaken(ByVal name As String, ByVal except As Feature) As Boolean
            Dim holder As Feature = FindFeature(name)
            Return holder IsNot Nothing AndAlso holder.Id() <> except.Id()
        End Function

        Friend Function FeatureAfter(ByVal feat As Feature) As Feature
            Return ComObject.ItemAfter(_features, Function(f) f.Id() = feat.Id())
        End Function

        Friend Function Title() As String
            Return Path.GetFileNameWithoutExtension(_fileName)
        End Function

        Friend Sub MarkChanged()
            _changed = True
        End Sub
    End Class

End Namespace
