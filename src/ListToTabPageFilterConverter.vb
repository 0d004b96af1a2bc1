''' <summary>
''' Builds the tag that opens a tab page filtered to a list of records, in the form
''' UCTabStatistics.getIDString gives: "TabPage=PlateList;plateID=5;plateID=7".
''' </summary>
Public Class ListToTabPageFilterConverter

    ''' <param name="ids">Record IDs; each becomes one "&lt;type&gt;ID=n" filter, repeated IDs once.</param>
    ''' <param name="type">Record type; its name with a lower-case first letter gives the ID column (Plate → plateID).</param>
    ''' <param name="prefix">The page part, e.g. "TabPage=PlateList".</param>
    Public Shared Function convertToTabPageFilter(ids As List(Of Integer), type As Type, prefix As String) As String
        Dim resultString As String = If(prefix, "")
        If IsNothing(ids) OrElse IsNothing(type) Then Return resultString
        Dim columnName As String = Char.ToLowerInvariant(type.Name(0)) & type.Name.Substring(1) & "ID"
        For Each id As Integer In ids.Distinct
            resultString += ";" + columnName + "=" + id.ToString
        Next
        Return resultString
    End Function

End Class
