' Combines FilterCriterion conditions and nested FilterDefinition groups into a tree evaluated by
' Matches, joined at each level by an And or Or junction. The Predicate property and the widening
' conversion expose Matches as a Predicate(Of Object) bound to this instance. Edits to the
' junction or lists made after the conversion therefore still change what the predicate returns.
#If SILVERLIGHT Then
Imports Nito.Silverlight
#End If
Imports System.Security.Permissions
Imports System.Reflection
Imports System.ComponentModel
Imports FCL = System.Collections.Generic
Imports CLSC = System.CLSCompliantAttribute

<CLSC(True)> _
Public Class FilterDefinition
    Private _Junction As FilterJunction
    Private _Criteria As FCL.List(Of FilterCriterion)
    Private _Definitions As FCL.List(Of FilterDefinition)

    Sub New()
        _Criteria = New FCL.List(Of FilterCriterion)
        _Definitions = New FCL.List(Of FilterDefinition)
    End Sub

    Sub New(ByVal info As PropertyInfo, ByVal filterType As FilterType, ByVal value As Object)
        _Criteria = New FCL.List(Of FilterCriterion)
        _Definitions = New FCL.List(Of FilterDefinition)

        _Criteria.Add(New FilterCriterion(info, filterType, value))
    End Sub

    ''' <summary>
    ''' Copies the junction and builds new lists holding the same criterion and definition objects.
    ''' Adding or removing entries on the copy leaves the source lists unchanged, while edits to a
    ''' shared criterion affect both.
    ''' </summary>
    Sub New(ByVal FilterDef As FilterDefinition)
        _Criteria = New FCL.List(Of FilterCriterion)
        _Definitions = New FCL.List(Of FilterDefinition)

        _Junction = FilterDef.Junction
        _Criteria = New FCL.List(Of FilterCriterion)(FilterDef.Criteria)
        _Definitions = New FCL.List(Of FilterDefinition)(FilterDef.Definitions)
    End Sub

    Public ReadOnly Property Predicate As Predicate(Of Object)
        <DebuggerStepThrough()> _
        Get
            Return AddressOf Matches
        End Get
    End Property

    ''' <summary>
    ''' Checks only this level's criteria by property name; nested definitions are not searched.
    ''' </summary>
    Public Function ContainsName(ByVal name As String) As Boolean
        For Each Filter As FilterCriterion In _Criteria
            If Filter.FilterInfo.Name = name Then Return True
        Next

        Return False
    End Function

    Public Property Junction As FilterJunction
        <DebuggerStepThrough()> _
        Get
            Return _Junction
        End Get
        Set(ByVal value As FilterJunction)
            _Junction = value
        End Set
    End Property

    Public ReadOnly Property Criteria As FCL.IList(Of FilterCriterion)
        <DebuggerStepThrough()> _
        Get
            If _Criteria Is Nothing Then
                Return New FCL.List(Of FilterCriterion)
            Else
                Return _Criteria
            End If
        End Get
    End Property

    Public ReadOnly Property Definitions As FCL.IList(Of FilterDefinition)
        Get
            If _Definitions Is Nothing Then
                Return New FCL.List(Of FilterDefinition)
            Else
                Return _Definitions
            End If
        End Get
    End Property

    ''' <summary>
    ''' Criteria are tested before nested definitions, and evaluation stops at the first deciding
    ''' result. An empty And group returns True and an empty Or group returns False, so a definition
    ''' with no entries accepts every item under And and rejects every item under Or.
    ''' </summary>
    Public Function Matches(ByVal item As Object) As Boolean
        Select Case Junction
            Case FilterJunction.JunctionAnd
                For Each Filter As FilterCriterion In Criteria
                    If Filter.Matches(item) = False Then Return False
                Next
                For Each Definition In Definitions
                    If Definition.Matches(item) = False Then Return False
                Next
                Return True

            Case FilterJunction.JunctionOr
                For Each Filter As FilterCriterion In Criteria
                    If Filter.Matches(item) Then Return True
                Next
                For Each Definition In Definitions
                    If Definition.Matches(item) Then Return True
                Next
                Return False

            Case Else
                ' Reached for any junction value other than JunctionAnd and JunctionOr.
                Throw New ArgumentOutOfRangeException("Unknown filter junction")

        End Select
    End Function

    Public Shared Widening Operator CType(ByVal Definition As FilterDefinition) As Predicate(Of Object)
        Return Definition.Predicate
    End Operator
End Class
