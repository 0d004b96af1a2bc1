''' <summary>
''' Where a tab page stands, its icon, and which page a tag such as
''' "TabPage=PlateList;plateID=5;plateID=7" opens with which filters.
''' </summary>
Public Class BDETabManager

    Public Enum TabLocation
        Left
        Right
        DetachedShared
        DetachedSingle
    End Enum

    ''' <summary>
    ''' Icon of a page from the application resources ("Bitmap.TabPage.&lt;tag&gt;"); Nothing when there is none.
    ''' </summary>
    Public Shared Function TabIcon(tag As String) As ImageSource
        If IsNothing(Application.Current) OrElse String.IsNullOrEmpty(tag) Then Return Nothing
        Return TryCast(Application.Current.TryFindResource("Bitmap.TabPage." & tag), ImageSource)
    End Function

    ''' <summary>
    ''' Page tags and the classes of their pages.
    ''' </summary>
    Public Shared Function PageTypes() As Dictionary(Of String, Type)
        Return New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase) From {
            {"Dashboard", GetType(UCTabDashboard)},
            {"Stock", GetType(UCTabStock)},
            {"PlateList", GetType(UCTabPlateList)},
            {"Production", GetType(UCTabProduction)},
            {"StockLocation", GetType(UCTabStockLocation)},
            {"MaterialType", GetType(UCTabMaterialList)},
            {"Article", GetType(UCTabArticle)},
            {"Transport", GetType(UCTabTransport)},
            {"Statistics", GetType(UCTabStatistics)},
            {"Users", GetType(UCTabUsers)},
            {"UserGroup", GetType(UCTabUserGroup)},
            {"StockTaking", GetType(UCTabStockTaking)},
            {"Default", GetType(UCTabInfo)}}
    End Function

    ''' <summary>
    ''' Splits a tag into the page it names and its filters. A plain tag ("Production") is the page
    ''' itself; "TabPage=Article;ArticleID=3" gives page "Article" and the filter ArticleID = 3. A key
    ''' may come more than once; parts without "=" or without a value are left out.
    ''' </summary>
    Public Shared Function parseTag(tag As String, ByRef filters As List(Of FilterManager.Filter)) As String
        Dim pageTag As String = ""
        filters = New List(Of FilterManager.Filter)
        If String.IsNullOrEmpty(tag) Then Return pageTag

        If Not tag.Contains("=") Then Return tag.Trim()

        For Each part As String In tag.Split(";"c)
            Dim pos As Integer = part.IndexOf("="c)
            If pos <= 0 Then Continue For
            Dim key As String = part.Substring(0, pos).Trim()
            Dim value As String = part.Substring(pos + 1).Trim()
            If key.Equals("TabPage", StringComparison.OrdinalIgnoreCase) Then
                pageTag = value
            ElseIf Not String.IsNullOrEmpty(value) Then
                filters.Add(New FilterManager.Filter With {.Tag = key, .Value = value})
            End If
        Next
        Return pageTag
    End Function

End Class
