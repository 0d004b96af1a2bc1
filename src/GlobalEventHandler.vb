''' <summary>
''' Handlers the tab pages attach to the records they create.
''' </summary>
Public Class GlobalEventHandler

    ''' <summary>
    ''' Accepted changes of a record that is already stored are announced as a change of that record,
    ''' so that open lists show it (a record saved for the first time is announced by its Save).
    ''' </summary>
    Public Shared Sub HandleAcceptedChanges(ByVal acceptedObject As BaseClassData)
        Try
            If Not IsNothing(acceptedObject) AndAlso acceptedObject.ID.HasValue AndAlso Not acceptedObject.wasNewObject Then
                ObjectCreationManager.invokeObjectAddedOrChanged(acceptedObject, acceptedObject.RootNameSpace)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Die Änderung konnte nicht weitergegeben werden.", False, True)
        End Try
    End Sub

End Class
