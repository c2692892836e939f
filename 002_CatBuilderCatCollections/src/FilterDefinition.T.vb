' Tests items of type T against the criteria and nested definitions held by the base
' FilterDefinition, and combines the results by its junction. The same test is exposed as a
' Predicate(Of T), directly or through a widening conversion, so a definition can be passed
' wherever a predicate is expected.
Imports System.Reflection

Imports Cat.Extensions

<CLSCompliant(True)> Public Class FilterDefinition(Of T)
    Inherits FilterDefinition

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal info As PropertyInfo, ByVal filterType As FilterType, ByVal value As Object)
        MyBase.New(info, filterType, value)
    End Sub
    Public Sub New(ByVal FilterDef As FilterDefinition)
        MyBase.New(FilterDef)
    End Sub

    Public ReadOnly Property Predicate() As Predicate(Of T)
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return New Predicate(Of T)(AddressOf Matches)
        End Get
    End Property
    ''' <summary>
    ''' With And, the first failing criterion or nested definition ends the test, and True is
    ''' returned when both are empty; with Or, the first match ends it, and False is returned when
    ''' both are empty.
    ''' </summary>
    Public Function Matches(ByVal item As T) As Boolean
        Select Case Junction
            Case FilterJunction.JunctionAnd
                For Each Filter As FilterCriterion In Criteria
                    If Not Filter.Matches(item) Then Return False
                Next
                ' The typed loop variable casts each nested definition, so every entry in
                ' Definitions must be a FilterDefinition(Of T).
                For Each Definition As FilterDefinition(Of T) In Definitions
                    If Not Definition.Matches(item) Then Return False
                Next
                Return True
            Case FilterJunction.JunctionOr
                For Each Filter As FilterCriterion In Criteria
                    If Filter.Matches(item) Then Return True
                Next
                For Each Definition As FilterDefinition(Of T) In Definitions
                    If Definition.Matches(item) Then Return True
                Next
                Return False
            Case Else
                Throw New ArgumentOutOfRangeException("Unknown filter junction")
        End Select
    End Function

    Public Shared Widening Operator CType(ByVal Definition As FilterDefinition(Of T)) As Predicate(Of T)
        Return Definition.Predicate
    End Operator

End Class
