' Tests one object against one condition on a reflected property. Text conditions compare the
' trimmed string form of the value against a case-insensitive regex built lazily from the filter
' value. Equals and NotEquals compare the raw value with Object.Equals. A SortRedirectAttribute on
' the property makes Matches read a named property of the item's runtime type instead. Each setter
' that affects matching clears the cached regex, so the next read of Regex rebuilds it.
#If SILVERLIGHT Then
Imports Nito.Silverlight
#End If
Imports System.Security.Permissions
Imports System.Reflection
Imports System.ComponentModel
Imports FCL = System.Collections.Generic
Imports CLSC = System.CLSCompliantAttribute
Imports System.Text
Imports System.Text.RegularExpressions

<CLSC(True)> _
Public Class FilterCriterion
    ''' <summary>
    ''' Redirect lookups see only public instance properties declared on the item's own runtime
    ''' type, not inherited ones.
    ''' </summary>
    Private Const Flags As _
        BindingFlags = BindingFlags.Public Or _
                       BindingFlags.Instance Or _
                       BindingFlags.DeclaredOnly

    Private _FilterInfo As PropertyInfo
    Private _FilterType As FilterType
    Private _FilterValue As Object
    ''' <summary>
    ''' Property name taken from the first SortRedirectAttribute on the filtered property; it is
    ''' Nothing when there is none.
    ''' </summary>
    Private _FilterRedirect As String

    Private _Regex As Regex

    ''' <summary>
    ''' All arguments are optional, so a criterion can be built empty and filled through the
    ''' properties; the regex is not built here.
    ''' </summary>
    Sub New(Optional ByVal __info As PropertyInfo = Nothing, Optional ByVal __filterType As FilterType = FilterType.Matches, Optional ByVal __value As Object = Nothing)
        _FilterInfo = __info
        _FilterType = __filterType
        _FilterValue = __value

        If __info IsNot Nothing Then
            Dim attributes() As Object = __info.GetCustomAttributes(GetType(SortRedirectAttribute), False)
            For Each attribute In attributes
                If TypeOf (attribute) Is SortRedirectAttribute Then
                    _FilterRedirect = CType(attribute, SortRedirectAttribute).PropertyName
                    Exit For
                End If
            Next
        End If
    End Sub

    Public Property FilterInfo As PropertyInfo
        <DebuggerStepThrough()> _
        Get
            Return _FilterInfo
        End Get
        Set(ByVal value As PropertyInfo)
            _FilterInfo = value
            ' The old property's redirect goes; the new property sets its own, if it has one.
            _FilterRedirect = Nothing
            If value IsNot Nothing Then
                Dim attributes() As Object = value.GetCustomAttributes(GetType(SortRedirectAttribute), False)
                For Each attribute In attributes
                    If TypeOf (attribute) Is SortRedirectAttribute Then
                        _FilterRedirect = CType(attribute, SortRedirectAttribute).PropertyName
                        Exit For
                    End If
                Next
            End If

            _Regex = Nothing
        End Set
    End Property

    Public Property FilterType As FilterType
        <DebuggerStepThrough()> _
        Get
            Return _FilterType
        End Get
        Set(ByVal value As FilterType)
            _FilterType = value
            _Regex = Nothing
        End Set
    End Property

    Public Property FilterValue As Object
        <DebuggerStepThrough()> _
        Get
            Return _FilterValue
        End Get
        Set(ByVal value As Object)
            _FilterValue = value
            _Regex = Nothing
        End Set
    End Property

    Public ReadOnly Property Regex As Regex
        Get
            If _Regex Is Nothing Then
                Dim currentValue = Me.FilterValue
                Dim filterText As String

                If currentValue Is Nothing Then
                    filterText = String.Empty
                Else
                    filterText = currentValue.ToString
                End If

                ' The value is escaped so it matches literally. For FilterValue "a.b", Begins
                ' gives "^a\.b", Matches gives "^a\.b$", and Contains keeps "a\.b" unanchored so
                ' it matches anywhere. A Nothing value gives an empty pattern, which Contains and
                ' Begins match on any text and Matches only on empty text.
                Dim pattern As String = System.Text.RegularExpressions.Regex.Escape(filterText)

                Select Case Me.FilterType
                    Case FilterType.Matches
                        pattern = "^" + pattern + "$"

                    Case FilterType.Begins
                        pattern = "^" + pattern

                End Select

                _Regex = New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            End If

            Return _Regex
        End Get
    End Property

    Public Function Matches(ByVal item As Object) As Boolean
        Dim info = _FilterInfo

        ' The redirect property is resolved per item, so items of different types can each supply
        ' their own property of that name.
        If item IsNot Nothing AndAlso _FilterRedirect IsNot Nothing Then
            info = item.GetType().GetProperty(_FilterRedirect, Flags)
        End If

        Select Case FilterType
            Case FilterType.Contains, FilterType.Matches, FilterType.Begins
                Dim rightSide As String = String.Empty
                If item IsNot Nothing Then
                    Dim r As Object = info.GetValue(item, Nothing)
                    If r IsNot Nothing Then
                        ' Because of the trim, "  abc " satisfies Matches for "abc"; a null item
                        ' or null value is tested as empty text.
                        rightSide = r.ToString.Trim
                    End If
                End If

                Return Regex.IsMatch(rightSide)

            Case FilterType.Equals
                If item Is Nothing Then
                    Return (Me.FilterValue Is Nothing)
                Else
                    ' Object.Equals needs the same boxed type as well as the same value, so an
                    ' Integer 5 property does not equal a Long 5 filter value.
                    Return Object.Equals(info.GetValue(item, Nothing), Me.FilterValue)
                End If

            Case FilterType.NotEquals
                If item Is Nothing Then
                    Return (Me.FilterValue IsNot Nothing)
                Else
                    Return Not Object.Equals(info.GetValue(item, Nothing), Me.FilterValue)
                End If

            Case Else
                Throw New ArgumentOutOfRangeException("Unknown filter type")

        End Select
    End Function

    ''' <summary>
    ''' Two criteria are equal when their property and filter value are equal; FilterType is not
    ''' part of the comparison.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other = TryCast(obj, FilterCriterion)
        If other Is Nothing Then Return False

        If Not Object.Equals(Me.FilterInfo, other.FilterInfo) Then Return False
        If Not Object.Equals(Me.FilterValue, other.FilterValue) Then Return False
        Return True
    End Function

End Class
