Imports System.Collections

''' <summary>
''' Holds key/value pairs parsed from text such as a=1 b="x y" c in a SortedList, and keeps
''' Expression rewritten from the sorted entries after each change.
''' </summary>
Public Class TextParser : Inherits SortedList

#Region "Fields"

    Private m_Operator As String = "="
    Private m_Delimiter As String = " "
    Private m_Expression As String
    ''' <summary>
    ''' Affects only how the delimiter, qualifier and operator are matched; the keys are still
    ''' ordered and looked up by the SortedList's default comparer.
    ''' </summary>
    Private m_IgnoreCase As Boolean = True
    Private m_Qualifier As String = """"

#End Region

#Region "Constructors"

    Public Sub New()
        Me.Expression = Nothing
    End Sub

    Public Sub New(ByVal expression As String)
        Me.Expression = expression
    End Sub

    ''' <summary>
    ''' The settings are assigned before Expression because the Expression setter parses at once;
    ''' the reverse order would parse with the default settings.
    ''' </summary>
    Public Sub New(ByVal expression As String, ByVal Delimiter As String, ByVal Qualifier As String, ByVal [Operator] As String)
        Me.Operator = [Operator]
        Me.Delimiter = Delimiter
        Me.Qualifier = Qualifier
        Me.Expression = expression
    End Sub

#End Region

#Region "Properties"

    Public Property Delimiter() As String
        Get
            Return Me.m_Delimiter
        End Get
        Set(ByVal Value As String)
            ' An empty delimiter would match at every position in Split. Changing the delimiter
            ' does not re-parse the current Expression.
            If Value Is Nothing Then
                Throw New ArgumentException("The value Nothing is not supported")
            End If
            If Value = String.Empty Then
                Throw New ArgumentException("An empty value is not supported")
            End If
            Me.m_Delimiter = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the normalized text, not the input: setting "b=2  a=1" gives back "a=1
    ''' b=2".
    ''' </summary>
    Public Property Expression() As String
        Get
            Return Me.m_Expression
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            Me.m_Expression = Value.Trim
            Me.Parse()
            Me.Sort()
        End Set
    End Property

    Public Property IgnoreCase() As Boolean
        Get
            Return Me.m_IgnoreCase
        End Get
        Set(ByVal Value As Boolean)
            Me.m_IgnoreCase = Value
        End Set
    End Property

    ''' <summary>
    ''' Convert.ToString turns a missing key or a key without a value into an empty string, so use
    ''' ContainsKey to tell these apart.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal key As String) As String
        Get
            Return Convert.ToString(MyBase.Item(key))
        End Get
    End Property

    Public Property [Operator]() As String
        Get
            Return Me.m_Operator
        End Get
        Set(ByVal Value As String)
            ' With an empty operator, IndexOf returns 0, the p > 0 test fails and every field
            ' becomes a key with no value.
            If Value Is Nothing Then Value = String.Empty
            Me.m_Operator = Value
        End Set
    End Property

    Public Property Qualifier() As String
        Get
            Return Me.m_Qualifier
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            Me.m_Qualifier = Value
        End Set
    End Property

#End Region

#Region "Methods"

    Public Overloads Sub Add(ByVal key As String)
        Me.Add(key, Nothing)
    End Sub

    ''' <summary>
    ''' Appends to the text and re-assigns Expression, which re-parses and re-sorts the whole list.
    ''' A value containing the delimiter or qualifier is wrapped in qualifiers, so Add("c", "x y")
    ''' appends c="x y".
    ''' </summary>
    Public Overloads Sub Add(ByVal key As String, ByVal value As String)

        If Me.ContainsKey(key) Then
            Throw New ArgumentException("The specified key already exists")
        End If

        ' A blank value is written as a bare key, which Parse later stores as Nothing.
        If value Is Nothing OrElse value.Trim.Length = 0 Then
            Me.Expression &= Me.Delimiter & key
        Else
            If (Me.IgnoreCase AndAlso value.ToUpper.IndexOf(Me.Delimiter.ToUpper) >= 0) OrElse _
                (Me.IgnoreCase AndAlso value.ToUpper.IndexOf(Me.Qualifier.ToUpper) >= 0) OrElse _
                (Not Me.IgnoreCase AndAlso value.IndexOf(Me.Delimiter) >= 0) OrElse _
                (Not Me.IgnoreCase AndAlso value.IndexOf(Me.Qualifier) >= 0) Then
                Me.Expression &= Me.Delimiter & key & Me.Operator & Me.Qualifier & value & Me.Qualifier
            Else
                Me.Expression &= Me.Delimiter & key & Me.Operator & value
            End If
        End If
    End Sub

    Public Overrides Sub Clear()
        MyBase.Clear()
        ' Setting an empty Expression parses to no entries and leaves the text empty.
        Me.Expression = String.Empty
    End Sub

    Public Overloads Function ContainsKey(ByVal key As String) As Boolean
        ' Keys are trimmed because Parse stores only trimmed keys.
        Return MyBase.ContainsKey(key.Trim)
    End Function

    Public Overloads Function ContainsValue(ByVal value As String) As Boolean
        Return MyBase.ContainsValue(value)
    End Function

    Public Shadows Function GetByIndex(ByVal index As Integer) As String
        Return Convert.ToString(MyBase.GetByIndex(index))
    End Function

    Public Shadows Function GetKey(ByVal index As Integer) As String
        Return Convert.ToString(MyBase.GetKey(index))
    End Function

    Public Function GetKeyList() As String()
        ' With zero keys, the bound -1 yields an empty array. The array is a snapshot in sorted
        ' order, which Sort walks.
        Dim result(Me.Keys.Count - 1) As String
        Dim i As Integer = 0
        For Each key As String In Me.Keys
            result(i) = key
            i += 1
        Next
        Return result
    End Function

    Public Overloads Function IndexOfKey(ByVal key As String) As Integer
        Return MyBase.IndexOfKey(key.Trim)
    End Function

    Public Overloads Function IndexOfValue(ByVal value As String) As Integer
        Return MyBase.IndexOfValue(value)
    End Function

    Public Overloads Sub Remove(ByVal key As String)
        If Me.ContainsKey(key) Then
            MyBase.Remove(key.Trim)
            ' Rebuilds the text from the remaining entries without parsing it again.
            Me.Sort
        End If
    End Sub

    Public Overrides Sub RemoveAt(ByVal index As Integer)
        ' An index at or beyond Count is ignored.
        If Count > index Then
            MyBase.RemoveAt(index)
            Me.Sort
        End If
    End Sub

    ''' <summary>
    ''' Removes the entry and adds it again, so the new value goes through Add's quoting and a full
    ''' re-parse.
    ''' </summary>
    Public Sub SetByIndex(ByVal index As Integer, ByVal value As String)
        Dim key As String = Me.GetKey(index)
        Me.Remove(key)
        Me.Add(key, value)
    End Sub

    Public Overloads Function Split(ByVal expression As String, ByVal delimiter As String) As String()
        ' A Nothing qualifier equals "" in VB string comparison, so these overloads never treat
        ' quotes specially.
        Return Me.Split(expression, delimiter, Nothing, Me.IgnoreCase)
    End Function

    Public Overloads Function Split(ByVal expression As String, ByVal delimiter As String, ByVal ignoreCase As Boolean) As String()
        Return Me.Split(expression, delimiter, Nothing, ignoreCase)
    End Function

    Public Overloads Function Split(ByVal expression As String, ByVal delimiter As String, ByVal qualifier As String) As String()
        Return Me.Split(expression, delimiter, qualifier, Me.IgnoreCase)
    End Function

    ''' <summary>
    ''' Scans one character at a time. A qualifier match toggles quoted mode, and delimiters are
    ''' skipped while quoted. Fields keep their qualifier characters, so a=1 b="x y" splits into a=1
    ''' and b="x y". Doubled delimiters give empty fields.
    ''' </summary>
    Public Overloads Function Split(ByVal expression As String, ByVal delimiter As String, ByVal qualifier As String, ByVal ignoreCase As Boolean) As String()

        Dim f As Integer = 0
        Dim q As Boolean = False
        Dim fields As New ArrayList

        For i As Integer = 0 To expression.Length - 1

            If qualifier <> "" AndAlso (String.Compare(expression, i, qualifier, 0, qualifier.Length, ignoreCase) = 0) Then
                q = Not q
            ElseIf Not q AndAlso (Not delimiter Is Nothing) AndAlso (String.Compare(expression, i, delimiter, 0, delimiter.Length, ignoreCase) = 0) Then
                fields.Add(expression.Substring(f, i - f))
                f = i + delimiter.Length
            End If

        Next

        ' A trailing delimiter leaves no empty last field, and an empty expression returns an
        ' empty array.
        If f < expression.Length Then
            fields.Add(expression.Substring(f, expression.Length - f))
        End If

        Dim result(fields.Count - 1) As String
        fields.CopyTo(result)
        Return result

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Only the first operator splits a field, so a=1=2 gives key a and value 1=2. An operator at
    ''' position 0 makes the whole field a key.
    ''' </summary>
    Private Sub Parse()

        Dim p As Integer
        Dim key As String
        Dim value As String

        Dim fields() As String = Me.Split(Me.Expression, Me.Delimiter, Me.Qualifier, Me.IgnoreCase)

        MyBase.Clear()

        If Not fields Is Nothing Then

            For Each f As String In fields

                If Me.IgnoreCase Then
                    p = f.ToUpper.IndexOf(Me.Operator.ToUpper)
                Else
                    p = f.IndexOf(Me.Operator)
                End If

                If p > 0 Then
                    key = f.Substring(0, p).Trim
                    value = f.Substring(p + Me.Operator.Length).Trim
                Else
                    key = f.Trim
                    value = Nothing
                End If

                ' Empty fields produce empty keys, which are skipped, and for a repeated key the
                ' first occurrence wins.
                If key <> "" AndAlso Not MyBase.ContainsKey(key) Then
                    MyBase.Add(key, value)
                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Writes m_Expression directly, not through the property, so it does not trigger another
    ''' parse. Values keep any qualifiers from Split, so quoted values survive. Keys a=1 and c build
    ''' " a=1 c", which becomes "a=1 c".
    ''' </summary>
    Private Sub Sort()
        Dim value As String
        Me.m_Expression = String.Empty
        For Each key As String In Me.GetKeyList
            value = Me.Item(key)
            If value Is Nothing OrElse value.Length = 0 Then
                Me.m_Expression &= Me.Delimiter & key
            Else
                Me.m_Expression &= Me.Delimiter & key & Me.Operator & value
            End If
        Next
        If Me.m_Expression.StartsWith(Me.Delimiter, StringComparison.Ordinal) Then Me.m_Expression = Me.m_Expression.Substring(Me.Delimiter.Length)
        Me.m_Expression = Me.m_Expression.Trim
    End Sub

#End Region

End Class
