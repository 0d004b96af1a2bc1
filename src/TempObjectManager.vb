Imports System.Reflection
Imports System.Runtime.Serialization

''' <summary>
''' Keeps a temporary copy (isTempObject) of every record that is being edited, registered under the
''' record's tag ("&lt;table&gt;.&lt;ID&gt;" or "&lt;table&gt;.#&lt;tempID&gt;"), and deep-clones records.
''' </summary>
Public Class TempObjectManager

    Private Class TempInstance
        Public original As BaseClassData
        Public copy As BaseClassData
    End Class

    Private Shared instances As New Dictionary(Of String, TempInstance)
    Private Shared ReadOnly instanceLock As New Object
    Private Shared WithEvents tmeUpdate As New Timers.Timer(30000)

    ''' <summary>Registers a temporary copy of the record under its current tag.</summary>
    Public Shared Sub createNewInstance(obj As BaseClassData)
        If IsNothing(obj) Then Return
        Dim copy As BaseClassData = DeepClone(obj)
        copy.isTempObject = True
        SyncLock instanceLock
            instances(obj.objectTag(False)) = New TempInstance With {.original = obj, .copy = copy}
        End SyncLock
    End Sub

    ''' <summary>True when a temporary copy is registered under the tag.</summary>
    Public Shared Function checkForObject(obj As BaseClassData, tag As String) As Boolean
        If String.IsNullOrEmpty(tag) Then Return False
        SyncLock instanceLock
            Return instances.ContainsKey(tag)
        End SyncLock
    End Function

    ''' <summary>Removes the temporary copies of the record (under its ID tag and its temp tag).</summary>
    Public Shared Sub RemoveInstance(obj As BaseClassData)
        If IsNothing(obj) Then Return
        SyncLock instanceLock
            For Each tag As String In instances.Where(Function(x) x.Value.original Is obj OrElse x.Value.copy Is obj).Select(Function(x) x.Key).ToList
                instances.Remove(tag)
            Next
            If instances.Count = 0 Then tmeUpdate.Stop()
        End SyncLock
    End Sub

    ''' <summary>With True the copies are refreshed from the edited records every 30 seconds.</summary>
    Public Shared Sub KeepUpdated(keepThemUpdated As Boolean)
        If keepThemUpdated Then tmeUpdate.Start() Else tmeUpdate.Stop()
    End Sub

    Private Shared Sub tmeUpdate_Elapsed() Handles tmeUpdate.Elapsed
        SyncLock instanceLock
            For Each inst As TempInstance In instances.Values
                Try
                    Dim copy As BaseClassData = DeepClone(inst.original)
                    copy.isTempObject = True
                    inst.copy = copy
                Catch ex As Exception
                    LogManager.logDebug("Temporäre Kopie konnte nicht aktualisiert werden: " & ex.Message, True, Nothing)
                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copy of the record with all its fields; records and lists of records it holds are copied too,
    ''' event handlers are not taken over.
    ''' </summary>
    Public Shared Function DeepClone(Of T)(obj As T) As T
        Return CType(cloneObject(obj, New Dictionary(Of Object, Object)(ReferenceEqualityComparer.Instance)), T)
    End Function

    Private Shared Function cloneObject(obj As Object, done As Dictionary(Of Object, Object)) As Object
        If IsNothing(obj) Then Return Nothing
        If done.ContainsKey(obj) Then Return done(obj)
        Dim objType As Type = obj.GetType
        Dim result As Object = FormatterServices.GetUninitializedObject(objType)
        done.Add(obj, result)
        Dim t As Type = objType
        While Not IsNothing(t) AndAlso t IsNot GetType(Object)
            For Each fi As FieldInfo In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                Dim value As Object = fi.GetValue(obj)
                If TypeOf value Is [Delegate] Then Continue For
                If TypeOf value Is BaseClassData Then
                    value = cloneObject(value, done)
                ElseIf TypeOf value Is IList AndAlso Not value.GetType.IsArray AndAlso CType(value, IList).Cast(Of Object).Any(Function(x) TypeOf x Is BaseClassData) Then
                    Dim newList As IList = CType(Activator.CreateInstance(value.GetType), IList)
                    For Each item In CType(value, IList)
                        newList.Add(If(TypeOf item Is BaseClassData, cloneObject(item, done), item))
                    Next
                    value = newList
                End If
                fi.SetValue(result, value)
            Next
            t = t.BaseType
        End While
        Return result
    End Function

    Private Class ReferenceEqualityComparer
        Implements IEqualityComparer(Of Object)
        Public Shared ReadOnly Instance As New ReferenceEqualityComparer
        Public Overloads Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
            Return x Is y
        End Function
        Public Overloads Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
            Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
        End Function
    End Class

End Class
