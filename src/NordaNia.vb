' Builds CSV text on a StringBuilder and defines two plain data holders. The extensions differ
' only in where they write the field separator. AppendCSV writes a bare field, AppendCCSV puts a
' comma before it and AppendCSVC puts one after it. A row is therefore built by starting with
' AppendCSV and chaining AppendCCSV, or by using AppendCSVC for every field but the last. String
' fields are quoted when needed, but numbers and Booleans never are, and each extension returns
' the same builder so that calls can be chained.
Imports System.Text

''' <summary>
''' Holds the outcome of an operation: a success flag, a text to show and the error lines. All three
''' are fixed in the constructor and exposed only through read-only properties.
''' </summary>
Public Class ResultDataClass
    Public Sub New(ByVal Result As Boolean, ByVal ShowStr As String, ByVal ErrorStrArr As String())
        _Result = Result
        _ShowStr = ShowStr
        _ErrorStrArr = ErrorStrArr
    End Sub

    Private _Result As Boolean
    Public ReadOnly Property Result As Boolean
        Get
            Return _Result
        End Get
    End Property

    Private _ShowStr As String
    Public ReadOnly Property ShowStr As String
        Get
            Return _ShowStr
        End Get
    End Property

    Private _ErrorStrArr As String()
    Public ReadOnly Property ErrorStrArr As String()
        Get
            Return _ErrorStrArr
        End Get
    End Property

End Class

''' <summary>
''' A feature's name and the feature data of its sub-features, in tree order.
''' </summary>
Public Class FeatureDataClass
    Public Sub New(ByVal FeatName As String)
        _FeatName = FeatName
    End Sub

    Private _FeatName As String
    Public ReadOnly Property FeatName As String
        Get
            Return _FeatName
        End Get
    End Property

    ''' <summary>
    ''' Children are kept in the order AddSubFeat was called; nothing here rejects Nothing or a
    ''' child added twice.
    ''' </summary>
    Private _SubFeatureList As New List(Of FeatureDataClass)
    Public ReadOnly Property SubFeatureCount As Integer
        Get
            Return _SubFeatureList.Count
        End Get
    End Property

    ''' <summary>
    ''' List.ToArray builds a new array on every read, so changing the returned array leaves the
    ''' children list alone, though the child objects themselves are shared.
    ''' </summary>
    Public ReadOnly Property SubFeatureArr As FeatureDataClass()
        Get
            Return _SubFeatureList.ToArray
        End Get
    End Property

    Public Sub AddSubFeat(ByVal SubFeat As FeatureDataClass)
        _SubFeatureList.Add(SubFeat)
    End Sub

End Class

Module StringBuilderExtend

    ''' <summary>
    ''' [Extension]StringBuilder にCSV文字列を追加する.
    ''' </summary>
    ''' <param name="this">StringBuilderオブジェクト.</param>
    ''' <param name="value">追記する文字列.</param>
    ''' <returns>追記後のStringBuilderオブジェクト.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AppendCSV(ByVal this As StringBuilder, ByVal value As String) As StringBuilder

        ' A field is quoted when it holds a comma, double quote, CR, LF or tab, and any inner
        ' quotes are doubled. For example, a"b becomes "a""b", x,y becomes "x,y" and abc is
        ' written unchanged. A Nothing value throws NullReferenceException at the first Contains
        ' call.
        If value.Contains(",") OrElse value.Contains("""") OrElse value.Contains(vbCr) OrElse value.Contains(vbLf) OrElse value.Contains(vbTab) Then

            Return this.Append("""").Append(value.Replace("""", """""")).Append(""""c)
        Else

            Return this.Append(value)
        End If

    End Function

    ''' <summary>
    ''' [Extension]StringBuilder にCSV文字列を追加する.
    ''' </summary>
    ''' <param name="this">StringBuilderオブジェクト.</param>
    ''' <param name="value">追記する文字列.</param>
    ''' <returns>追記後のStringBuilderオブジェクト.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AppendCCSV(ByVal this As StringBuilder, ByVal value As String) As StringBuilder

        ' Uses the same quoting rule as AppendCSV with the separator written first, so adding c"d
        ' to a builder holding a,b gives a,b,"c""d".
        If value.Contains(",") OrElse value.Contains("""") OrElse value.Contains(vbCr) OrElse value.Contains(vbLf) OrElse value.Contains(vbTab) Then
            Return this.Append(",""").Append(value.Replace("""", """""")).Append(""""c)
        Else
            Return this.Append(","c).Append(value)
        End If

    End Function

    '''<summary>
    '''[Extension]StringBuilder にCSV文字列として整数を追加する.
    '''</summary>
    '''<param name="this">StringBuilderオブジェクト.</param>
    '''<param name="value">追記する整数.</param>
    '''<returns>追記後のStringBuilderオブジェクト.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AppendCCSV(ByVal this As StringBuilder, ByVal value As Integer) As StringBuilder

        ' Numbers are appended without quoting, in the form StringBuilder.Append gives them, with
        ' the comma first: 42 after x yields x,42.
        Return this.Append(","c).Append(value)

    End Function

    '''<summary>
    '''[Extension]StringBuilder にCSV文字列としてLong型の整数を追加する.
    '''</summary>
    '''<param name="this">StringBuilderオブジェクト.</param>
    '''<param name="value">追記するLong型の整数.</param>
    '''<returns>追記後のStringBuilderオブジェクト.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AppendCCSV(ByVal this As StringBuilder, ByVal value As Long) As StringBuilder

        Return this.Append(","c).Append(value)

    End Function

    '''<summary>
    '''[Extension]StringBuilder にCSV文字列として小数を追加する.
    '''</summary>
    '''<param name="this">StringBuilderオブジェクト.</param>
    '''<param name="value">追記する小数.</param>
    '''<returns>追記後のStringBuilderオブジェクト.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AppendCCSV(ByVal this As StringBuilder, ByVal [value] As Double) As StringBuilder

        Return this.Append(","c).Append(value)

    End Function

    '''<summary>
    '''[Extension]StringBuilder にCSV文字列として2値を追加する.
    '''</summary>
    '''<param name="this">StringBuilderオブジェクト.</param>
    '''<param name="value">追記する2値.</param>
    '''<returns>追記後のStringBuilderオブジェクト.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AppendCCSV(ByVal this As StringBuilder, ByVal value As Boolean) As StringBuilder

        ' Booleans are written as the words TRUE and FALSE, not as Boolean.ToString's True and
        ' False.
        Return this.Append(If(value, ",TRUE", ",FALSE"))

    End Function

    ''' <summary>
    ''' [Extension]StringBuilder にCSV文字列を追加する.
    ''' </summary>
    ''' <param name="this">StringBuilderオブジェクト.</param>
    ''' <param name="value">追記する文字列.</param>
    ''' <returns>追記後のStringBuilderオブジェクト.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AppendCSVC(ByVal this As StringBuilder, ByVal value As String) As StringBuilder

        ' Uses the same quoting rule as AppendCSV, but the separator follows the field, so the
        ' quoted branch closes with a quote and a comma together: a,b becomes "a,b",.
        If value.Contains(",") OrElse value.Contains("""") OrElse value.Contains(vbCr) OrElse value.Contains(vbLf) OrElse value.Contains(vbTab) Then

            Return this.Append("""").Append(value.Replace("""", """""")).Append(""",")
        Else

            Return this.Append(value).Append(","c)
        End If

    End Function
    '''<summary>
    '''[Extension]StringBuilder にCSV文字列として整数を追加する.
    '''</summary>
    '''<param name="this">StringBuilderオブジェクト.</param>
    '''<param name="value">追記する整数.</param>
    '''<returns>追記後のStringBuilderオブジェクト.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AppendCSVC(ByVal this As StringBuilder, ByVal value As Integer) As StringBuilder

        ' The comma follows the number, so the last field of a row needs a call that writes no
        ' trailing comma, such as AppendCSV.
        Return this.Append(value).Append(","c)

    End Function

    '''<summary>
    '''[Extension]StringBuilder にCSV文字列としてLong型の整数を追加する.
    '''</summary>
    '''<param name="this">StringBuilderオブジェクト.</param>
    '''<param name="value">追記するLong型の整数.</param>
    '''<returns>追記後のStringBuilderオブジェクト.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AppendCSVC(ByVal this As StringBuilder, ByVal value As Long) As StringBuilder

        Return this.Append(value).Append(","c)

    End Function

    '''<summary>
    '''[Extension]StringBuilder にCSV文字列として小数を追加する.
    '''</summary>
    '''<param name="this">StringBuilderオブジェクト.</param>
    '''<param name="value">追記する小数.</param>
    '''<returns>追記後のStringBuilderオブジェクト.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AppendCSVC(ByVal this As StringBuilder, ByVal [value] As Double) As StringBuilder

        Return this.Append(value).Append(","c)

    End Function

    '''<summary>
    '''[Extension]StringBuilder にCSV文字列として2値を追加する.
    '''</summary>
    '''<param name="this">StringBuilderオブジェクト.</param>
    '''<param name="value">追記する2値.</param>
    '''<returns>追記後のStringBuilderオブジェクト.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AppendCSVC(ByVal this As StringBuilder, ByVal value As Boolean) As StringBuilder

        Return this.Append(If(value, "TRUE,", "FALSE,"))

    End Function
    ''' <summary>
    ''' [Extension]StringBuilder にCSV文字列を追加する.
    ''' </summary>
    ''' <param name="this">StringBuilderオブジェクト.</param>
    ''' <param name="value">追記する文字列.</param>
    ''' <returns>追記後のStringBuilderオブジェクト.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AppendJoinCSV(ByVal this As StringBuilder, ByVal value As String()) As StringBuilder

        ' Every element but the last gets a trailing comma, and the last is written by AppendCSV
        ' without one, so {"a","b,c"} yields a,"b,c". The loop runs to Length - 2, so a
        ' one-element array skips it entirely.
        For i As Integer = 0 To value.Length - 2

            AppendCSVC(this, value(i))

        Next

        ' An empty array makes this index -1 and throws IndexOutOfRangeException; a Nothing array
        ' already throws at value.Length.
        AppendCSV(this, value(value.Length - 1))
        Return this

    End Function

    ''' <summary>
    ''' [Extension]StringBuilder にCSV文字列を追加する.
    ''' </summary>
    ''' <param name="this">StringBuilderオブジェクト.</param>
    ''' <param name="value">追記する文字列.</param>
    ''' <returns>追記後のStringBuilderオブジェクト.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AppendJoinCSVC(ByVal this As StringBuilder, ByVal value As String()) As StringBuilder

        ' Unlike AppendJoinCSV, every element including the last gets a trailing comma, so
        ' {"a","b"} yields a,b, and an empty array appends nothing.
        For i As Integer = 0 To value.Length - 1

            AppendCSVC(this, value(i))

        Next

        Return this

    End Function

End Module
