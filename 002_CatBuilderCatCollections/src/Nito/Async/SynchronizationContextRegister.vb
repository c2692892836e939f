Imports System.Threading

Namespace Nito.Async
    ''' <summary>
    ''' Tells the properties of a SynchronizationContext type. The Windows Forms and WPF contexts
    ''' run their work on one associated thread; the plain SynchronizationContext posts to the
    ''' thread pool; other types are unknown.
    ''' </summary>
    Public NotInheritable Class SynchronizationContextRegister
        Private Sub New()
        End Sub

        Public Shared Function Lookup(ByVal synchronizationContextType As Type) As SynchronizationContextProperties
            Select Case synchronizationContextType.FullName
                Case "System.Windows.Forms.WindowsFormsSynchronizationContext", "System.Windows.Threading.DispatcherSynchronizationContext"
                    Return SynchronizationContextProperties.Standard
            End Select
            If synchronizationContextType Is GetType(SynchronizationContext) Then
                Return SynchronizationContextProperties.NonReentrantPost
            End If
            Return SynchronizationContextProperties.None
        End Function
    End Class
End Namespace
