Imports Cat.Builder.CatCollections

''' <summary>
''' A small record for the tests: a Name and an Id, reporting its property changes.
''' </summary>
Public Class Person
    Implements INotifyPropertyChanged

    Private _Name As String
    Private _Id As Integer

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Id defaults to 0 when only a name is given, so items sorted by Name alone carry equal Ids.
    ''' </summary>
    Public Sub New(ByVal __name As String, Optional ByVal __id As Integer = 0)
        _Name = __name
        _Id = __id
    End Sub

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            ' Both setters raise PropertyChanged even when the new value equals the old one.
            _Name = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
        End Set
    End Property

    Public Property Id As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Id"))
        End Set
    End Property

    ''' <summary>
    ''' Changes the name without telling anyone.
    ''' </summary>
    Public Sub Rename(ByVal __name As String)
        ' Rename raises nothing, so a list sees the change only when UpdateItem is called for the
        ' item.
        _Name = __name
    End Sub

    ''' <summary>
    ''' Sorting by this property compares the Id.
    ''' </summary>
    <SortRedirect("Id")>
    Public ReadOnly Property Label As String
        Get
            ' For Name b and Id 1 this reads b#1.
            Return _Name & "#" & _Id
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Shared ReadOnly Property Descriptor(ByVal __name As String) As PropertyDescriptor
        Get
            ' If no property has the given name, TypeDescriptor's collection indexer returns
            ' Nothing.
            Return TypeDescriptor.GetProperties(GetType(Person))(__name)
        End Get
    End Property

    Public Shared Function Sorts(ByVal ParamArray __sorts() As ListSortDescription) As ListSortDescriptionCollection
        Return New ListSortDescriptionCollection(__sorts)
    End Function

    Public Shared Function Names(ByVal __items As IEnumerable(Of Person)) As String
        Dim result As New List(Of String)
        For Each item As Person In __items
            result.Add(item.Name)
        Next
        ' An empty sequence joins to an empty string.
        Return String.Join(",", result)
    End Function

End Class
