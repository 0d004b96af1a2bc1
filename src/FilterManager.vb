Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls

Public Class FilterManager

#Region "constants"
    ''' <summary>
    ''' Filter tags are strings of "Key:Value" pairs joined by ";" (e.g.
    ''' "FilterTag:Status;FilterLabel:Status;FilterQuery:Status = 1"), which AddFilter and
    ''' getFiltersFromFilterString split into a dictionary; these four constants are the keys looked
    ''' up there.
    ''' </summary>
    Const FILTERLABEL As String = "FilterLabel"
    Const FILTERQUERY As String = "FilterQuery"
    Const FILTERTAG As String = "FilterTag"
    Const FILTERVALUE As String = "FilterValue"
    ''' <summary>
    ''' Placeholders inside a FilterQuery that AddFilter replaces with the entered text, or with a
    ''' number for the numeric placeholder.
    ''' </summary>
    Const PLACEHOLDER_TEXT As String = "{TEXT}"
    Const PLACEHOLDER_NUMERIC As String = "{NUMERIC}"
    Const SEPARATOR As String = ";"
    ''' <summary>
    ''' Tag of the "more search results" button built in SetActiveFilters; the click handler
    ''' recognises it and reruns the search with getAllResults instead of removing a filter.
    ''' </summary>
    Const GetAllTag As String = "GetAllResults"
    ''' <summary>
    ''' A TextBox still showing this prompt text is treated as empty by RecursiveGetFilter and adds
    ''' no filter.
    ''' </summary>
    Public Const DefaultSearchText As String = "Suchbegriff eingeben"
#End Region

#Region "properties"
    Private _forceFullTextSearch As Boolean = False
    ''' <summary>
    ''' When True, RecursiveGetFilter adds a TextBox whose tag contains "FullTextSearch" as a filter
    ''' even when its text is empty.
    ''' </summary>
    Public Property forceFullTextSearch() As Boolean
        Get
            Return _forceFullTextSearch
        End Get
        Set
            _forceFullTextSearch = Value
        End Set
    End Property
    ''' <summary>
    ''' Keyed by the FilterTag value, so one entry per tag; GetFilter clears and refills it from the
    ''' controls on every call, so entries added from outside last only until the next read.
    ''' </summary>
    Public ActiveFilters As Dictionary(Of String, Filter) = New Dictionary(Of String, Filter) From {}
    ''' <summary>
    ''' Accessed late-bound (dgvOverView, OverViewType, reSetOverview), so the parent only needs
    ''' members with these names, and a missing one fails at run time rather than at compile time.
    ''' </summary>
    Dim _parent As Object
    ''' <summary>
    ''' Base list that in-memory filtering runs against; SetActiveFilters replaces it before each
    ''' search unless the manager has no parent.
    ''' </summary>
    Private _unFilteredList As List(Of BaseClassData) = New List(Of BaseClassData) From {}
    Private _resetUnFilteredList As Boolean = False
    ''' <summary>
    ''' Serialises every active filter's CompleteTag, joined by ";"; masking first turns the inner
    ''' "=", ":", ";" and "," into marker text, so the outer ";" separator stays unambiguous, e.g.
    ''' "FilterTag:A;FilterQuery:x=1" becomes
    ''' "FilterTag&lt;COLON&gt;A&lt;SEMICOLON&gt;FilterQuery&lt;COLON&gt;x&lt;EQUALS&gt;1".
    ''' </summary>
    Public ReadOnly Property getFilterStringFromFilters As String
        Get
            Dim Output As String
            If Not IsNothing(ActiveFilters) AndAlso ActiveFilters.Count > 0 Then
                Dim outputList As List(Of String) = New List(Of String)
                For Each fi In ActiveFilters.Values
                    outputList.Add(FilterManager.maskFilterTokens(fi.CompleteTag))
                Next
                Output = String.Join(SEPARATOR, outputList)
            Else
                Output = ""
            End If
            Return Output
        End Get
    End Property

    ''' <summary>
    ''' Builds a readable summary, e.g. Label "Status", Value "Open", LabelAddendum "active" gives
    ''' "Status: Open (active)"; a filter without value shows only its label, and entries are joined
    ''' with "/ ".
    ''' </summary>
    Public ReadOnly Property getFilterLabelString As String
        Get
            Dim Output As String
            If Not IsNothing(ActiveFilters) AndAlso ActiveFilters.Count > 0 Then
                Dim outputList As List(Of String) = New List(Of String)
                For Each fi In ActiveFilters.Values
                    outputList.Add(fi.Label & If(String.IsNullOrEmpty(fi.Value), "", ": ") & fi.Value & If(fi.LabelAddendum = "", "", " (" & fi.LabelAddendum & ")"))
                Next
                Output = String.Join("/ ", outputList)
            Else
                Output = ""
            End If
            Return Output
        End Get
    End Property
    ''' <summary>
    ''' Parses each serialised entry in order with the single-string overload and collects the
    ''' results.
    ''' </summary>
    Public Shared Function getFiltersFromFilterString(filterstrings As String()) As List(Of Filter)
        Dim ouputLst As List(Of Filter) = New List(Of Filter)
        For Each Filterstring In filterstrings
            Dim curFilter As Filter = getFiltersFromFilterString(Filterstring)
            If Not IsNothing(curFilter) Then ouputLst.Add(curFilter)
        Next

        Return ouputLst
    End Function
    ''' <summary>
    ''' Unmasks the marker text back to separators before splitting; FilterValue, FilterTag and
    ''' FilterLabel must be present for a filter to be built, FilterQuery is read directly, and an
    ''' empty value becomes "True"; CompleteTag and LabelAddendum stay unset.
    ''' </summary>
    Public Shared Function getFiltersFromFilterString(filterstring As String) As Filter
        Dim FilterDict As Dictionary(Of String, String) = HelperClasses.StringHelper.getDictionaryFromString(FilterManager.unmaskFilterTokens(filterstring), ";", ":")
        Dim outputFilter As Filter
        If FilterDict.ContainsKey(FILTERVALUE) AndAlso FilterDict.ContainsKey(FILTERTAG) AndAlso FilterDict.ContainsKey(FILTERLABEL) Then
            outputFilter = New Filter With {.Query = FilterDict(FILTERQUERY), .Tag = FilterDict(FILTERTAG), .Value = If(FilterDict.ContainsKey(FILTERVALUE) AndAlso Not String.IsNullOrEmpty(FilterDict(FILTERVALUE)), FilterDict(FILTERVALUE), "True"), .Label = FilterDict(FILTERLABEL)}
        Else
            Return Nothing
        End If
        Return outputFilter
    End Function
    ''' <summary>
    ''' None of the marker strings contains any of the four tokens, so masking and then unmasking
    ''' restores the text, provided it did not already contain a marker such as "&lt;COLON&gt;".
    ''' </summary>
    Private Shared ReadOnly maskedFilterTokens As New Dictionary(Of String, String) From {
        {"=", "<EQUALS>"},
        {":", "<COLON>"},
        {";", "<SEMICOLON>"},
        {",", "<COMMA>"}
    }

    ''' <summary>
    ''' Null or empty input yields "" instead of Nothing.
    ''' </summary>
    Private Shared Function maskFilterTokens(filterString As String) As String
        For Each token In maskedFilterTokens.Keys
            filterString = If(Not String.IsNullOrEmpty(filterString), filterString.Replace(token, maskedFilterTokens(token)), "")
        Next

        Return filterString
    End Function

    Private Shared Function unmaskFilterTokens(filterString As String) As String
        For Each token In maskedFilterTokens.Keys
            filterString = If(Not String.IsNullOrEmpty(filterString), filterString.Replace(maskedFilterTokens(token), token), "")
        Next

        Return filterString
    End Function


    Dim _doNotRemoveLastFilter As Boolean = False
    ''' <summary>
    ''' Checked by the filter button click handler: while exactly one filter is active, its button
    ''' only shows an info message instead of removing it.
    ''' </summary>
    Public Property doNotRemoveLastFilter() As Boolean
        Get
            Return _doNotRemoveLastFilter
        End Get
        Set
            _doNotRemoveLastFilter = Value
        End Set
    End Property

#End Region

#Region "Private function"
    ''' <summary>
    ''' Falls back to the application resources for the filter button style and template, and to the
    ''' configured root namespace when none is given; seeds the base list from a copy of the
    ''' parent's dgvOverView, then applies the current state of the controls. Any exception is only
    ''' logged, so a partly initialised manager can result.
    ''' </summary>
    Sub New(parent As Object, ByRef topFilterElement As Object, ByRef spCurrentFilters As Panel, ByVal RootNameSpace As String, Optional ByRef styleFilterBtn As Style = Nothing, Optional ByRef contentTemplateFilterBtn As DataTemplate = Nothing, Optional ByVal usedgvOverViewAsUnfilteredList As Boolean = False)
        _parent = parent
        Try
            If IsNothing(contentTemplateFilterBtn) Then contentTemplateFilterBtn = CType(Application.Current.TryFindResource("Dranolor.Filter.Button.DataTemplate"), DataTemplate)
            If IsNothing(styleFilterBtn) Then styleFilterBtn = CType(Application.Current.TryFindResource("Dranolor.Filter.Button.Style"), Style)
            Me.topFilterElement = topFilterElement
            Me.spCurrentFilters = spCurrentFilters
            Me.styleFilterBtn = styleFilterBtn
            Me.contentTemplateFilterBtn = contentTemplateFilterBtn

            If String.IsNullOrEmpty(RootNameSpace) Then
                _RootNameSpace = Configs.GalveToConfig.RootNameSpace
            Else
                _RootNameSpace = RootNameSpace
            End If

            If Not IsNothing(_parent.dgvOverView) Then
                ' The parent's dgvOverView must hold an ObservableCollection(Of BaseClassData);
                ' any other type fails this cast and ends the constructor in the logging handler.
                Dim ovc As ObservableCollection(Of BaseClassData) = CType(_parent.dgvOverView, ObservableCollection(Of BaseClassData))
                Me._unFilteredList = New List(Of BaseClassData)(ovc)
            End If
            Me._usedgvOverViewAsUnfilteredList = usedgvOverViewAsUnfilteredList
            Actualize(getAllResults:=False)
        Catch ex As Exception
            LogManager.logError(ex, "Failed to actualize filter", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Non-graphic mode has no controls: GetFilter returns "", SetFilter does nothing, and only
    ''' getFilteredList and getFilteredObservableCollection do useful work on the given list.
    ''' </summary>
    Sub New(unfilteredList As List(Of BaseClassData))
        _nonGraphicMode = True
        _unFilteredList = unfilteredList
    End Sub

    ''' <summary>
    ''' Stores the caller's list reference itself, so later changes the caller makes to that list
    ''' are seen by the filter methods.
    ''' </summary>
    Public Sub resetUnFilteredList(unfilteredList As List(Of BaseClassData))
        _unFilteredList = unfilteredList
    End Sub


    Private topFilterElement As Object
    Private styleFilterBtn As Style
    Private contentTemplateFilterBtn As DataTemplate
    Private spCurrentFilters As Panel
    Private _nonGraphicMode As Boolean = False

    ''' <summary>
    ''' Reads the controls into ActiveFilters and a filter string, then loads, filters and displays
    ''' the data for it.
    ''' </summary>
    Public Sub Actualize(Optional getAllResults As Boolean = False)

        Dim filterstring As String = GetFilter()
        SetActiveFilters(filterstring, getAllResults)

    End Sub

    Private _fullTextMode As Boolean = False
    Private _RootNameSpace As String

    ''' <summary>
    ''' Calls GetFilter, so as a side effect ActiveFilters is rebuilt from the controls.
    ''' </summary>
    Public Function hasFilters() As Boolean
        If Not String.IsNullOrEmpty(GetFilter()) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Walks the control tree from topFilterElement, where each filled control adds its filter via
    ''' AddFilter, then joins all queries with NoCheck.
    ''' </summary>
    Public Function GetFilter() As String
        If _nonGraphicMode Then
            Return ""
        Else
            ActiveFilters.Clear()
            RecursiveGetFilter(topFilterElement)
            Return BuildFilterString()
        End If
    End Function
    Private _usedgvOverViewAsUnfilteredList As Boolean = False

    ''' <summary>
    ''' Expects "FilterTag:&lt;tag&gt;" and passes everything after the first colon, e.g.
    ''' "FilterTag:Status" gives "Status"; clearing the matching control and then rereading all
    ''' controls yields the remaining filter string.
    ''' </summary>
    Private Function RemoveFilter(ByRef tag As String) As String
        If _nonGraphicMode Then
            Return ""
        End If
        If String.IsNullOrEmpty(tag) Then Return Nothing
        If Not tag.Contains(FILTERTAG & ":") Then Return Nothing
        Dim fLabel As String = tag.Substring(tag.IndexOf(":") + 1)
        RecursivSetOrRemoveFilter(topFilterElement, fLabel, Nothing)

        Return GetFilter()
    End Function

    ''' <summary>
    ''' A copy of the active filters is iterated because each RemoveFilter call ends in GetFilter,
    ''' which clears and refills ActiveFilters. New values are set with keepFilter, so several
    ''' filters for one TextBox tag accumulate as "a|b".
    ''' </summary>
    Public Sub SetFilter(ByRef filist As List(Of Filter), getAllResults As Boolean)
        If Not _nonGraphicMode Then
            Dim removeFiList As List(Of Filter) = ActiveFilters.Values.ToList
            For Each filter In removeFiList
                RemoveFilter(FILTERTAG & ":" & filter.Tag)
            Next
            For Each filter In filist
                RecursivSetOrRemoveFilter(topFilterElement, filter.Tag, filter.Value, True)
            Next
            Actualize(getAllResults)
        End If
    End Sub

    ''' <summary>
    ''' Click handler of every filter button; the "more results" button reruns the current filter
    ''' with getAllResults, and any other button removes its own filter and reapplies the rest.
    ''' </summary>
    Private Sub RemoveFilter(sender As Object, e As System.Windows.RoutedEventArgs)
        If String.Equals(sender.tag, GetAllTag, StringComparison.CurrentCultureIgnoreCase) Then
            Dim allFilterString As String = GetFilter()
            SetActiveFilters(allFilterString, True)
            Return
        ElseIf ActiveFilters.Count = 1 And _doNotRemoveLastFilter Then
            LogManager.logInfo("Letzter Filter kann hier nicht entfernt werden.", True, True)
            Return
        End If

        Dim filterstring As String = RemoveFilter(sender.tag)
        SetActiveFilters(filterstring)
    End Sub
    ''' <summary>
    ''' Uses reflection, so only public instance properties are found; late-bound members on the
    ''' object are not.
    ''' </summary>
    Private Shared Function checkHasProperty(objectt As Object, propertyy As String) As Boolean
        Return objectt.GetType.GetProperty(propertyy) IsNot Nothing
    End Function
    ''' <summary>
    ''' NoCheck joins all filters except "[FT]" tags; OnlyValid and OnlyInvalid split filters by
    ''' whether their fields are valid search fields of the overview type ("[FT]" tags count as
    ''' valid); the two full-text options do the same as NoCheck and OnlyValid but skip the
    ''' FullTextSearch filter itself.
    ''' </summary>
    Private Enum filterStringOptions
        NoCheck
        OnlyValid
        OnlyInvalid
        GetAdditionalFullTextFilters
        GetPreFullTextFilters
    End Enum
    ''' <summary>
    ''' Joins the queries of the active filters with " AND ", choosing them by filterOptions; in the
    ''' three non-full-text modes a FullTextSearch filter returns its own query alone and switches
    ''' on _fullTextMode, which SetActiveFilters then uses to pick the query path.
    ''' </summary>
    Private Function BuildFilterString(Optional filterOptions As filterStringOptions = filterStringOptions.NoCheck, Optional overviewType As Type = Nothing) As String
        If ActiveFilters.Count = 0 Then Return ""

        Dim queryString As String = ""
        Dim first As Boolean = True

        For Each filter In ActiveFilters.Values
            ' The return discards any queries already joined from earlier filters, so a full-text
            ' filter replaces the whole string regardless of its position.
            If filter.Tag = "FullTextSearch" And Not filterOptions = filterStringOptions.GetAdditionalFullTextFilters And Not filterOptions = filterStringOptions.GetPreFullTextFilters Then
                queryString = filter.Query
                _fullTextMode = True
                Return queryString
            ElseIf filter.Tag = "FullTextSearch" And (filterOptions = filterStringOptions.GetAdditionalFullTextFilters Or filterOptions = filterStringOptions.GetPreFullTextFilters) Then
                Continue For
            End If
            If filterOptions <> filterStringOptions.GetAdditionalFullTextFilters AndAlso filterOptions <> filterStringOptions.GetPreFullTextFilters Then
                _fullTextMode = False
            End If

            Dim tkn As New Tokenizer(filter.Query)
            Dim tkns As IEnumerable(Of Token) = tkn.Tokenize
            ' The type is resolved once and reused for the remaining filters: the parent's
            ' OverViewType if it has that property, else the first base list item's type, else
            ' BaseClassData.
            If IsNothing(overviewType) OrElse overviewType.Equals(GetType(BaseClassData)) Then
                If checkHasProperty(_parent, "OverViewType") Then
                    overviewType = _parent.OverViewType
                ElseIf Not IsNothing(_unFilteredList) AndAlso _unFilteredList.Count > 0 Then
                    overviewType = _unFilteredList.First.GetType
                Else
                    overviewType = GetType(BaseClassData)
                End If
            End If
            Select Case filterOptions
                Case filterStringOptions.NoCheck, filterStringOptions.GetAdditionalFullTextFilters
                    If filter.Tag.Contains("[FT]") Then Continue For
                    If first Then
                        ' Wraps each query in parentheses unless it already contains one, e.g. "A
                        ' = 1" and "B = 2" become "(A = 1) AND (B = 2)"; the check is only for
                        ' containment, so "(A = 1) OR B = 2" is left as is.
                        queryString = If(filter.Query.Contains("("), "", "(") & filter.Query & If(filter.Query.Contains(")"), "", ")")
                        first = False
                    Else
                        queryString = queryString & " AND " & If(filter.Query.Contains("("), "", "(") & filter.Query & If(filter.Query.Contains(")"), "", ")")
                    End If
                ' These queries go to the database through getListByFilter and are joined without
                ' added parentheses.
                Case filterStringOptions.OnlyValid, filterStringOptions.GetPreFullTextFilters
                    If filter.Tag.Contains("[FT]") OrElse ObjectCreationManager.checkForValidSearchFields(overviewType, tkns, _RootNameSpace) Then
                        If first Then
                            queryString = filter.Query
                            first = False
                        Else
                            queryString = queryString & " AND " & filter.Query
                        End If
                    End If

                Case filterStringOptions.OnlyInvalid
                    If Not ObjectCreationManager.checkForValidSearchFields(overviewType, tkns, _RootNameSpace) Then
                        If first Then
                            queryString = filter.Query
                            first = False
                        Else
                            queryString = queryString & " AND " & filter.Query
                        End If
                    End If

            End Select
        Next
        Return queryString
    End Function
    Private Function GetSortedFilterList(filterString As String) As IEnumerable(Of System.Text.RegularExpressions.Group)
        ' Collects the parenthesised groups that contain no further parentheses, e.g. in "(A AND
        ' (B = 1))" only "(B = 1)".
        Dim listOfAllConditions = (From i As System.Text.RegularExpressions.Group In System.Text.RegularExpressions.Regex.Matches(filterString, "\(([^(^)]*)\)") Select i).ToList
        Dim dictOfAllConditions As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)

        If listOfAllConditions.Count > 1 Then
            For Each c As Object In listOfAllConditions
                Dim cnt As Integer = 0
                ' Depth of a group is the count of "(" minus ")" before its first occurrence in
                ' the string, e.g. "((x = 1))" gives depth 1 for "(x = 1)".
                For Each letter As Char In filterString.Substring(0, filterString.IndexOf(c.value)).ToCharArray()
                    If CType(letter, String) = "(" Then
                        cnt += 1
                    End If
                    If CType(letter, String) = ")" Then
                        cnt -= 1
                    End If
                Next
                dictOfAllConditions.Add(c.value, cnt)
            Next
        End If

        If listOfAllConditions.Count > 1 Then
            For Each c As Object In listOfAllConditions
                c = GetSortedFilterList(c.Value)
            Next
        End If

        Return listOfAllConditions
    End Function

    ''' <summary>
    ''' Filters the base list in memory with the parser and removes duplicates; an empty filter
    ''' string returns a new collection with the whole list, while an empty base list or any
    ''' exception yields an empty collection.
    ''' </summary>
    Public Function getFilteredObservableCollection(filterString As String) As ObservableCollection(Of BaseClassData)
        Dim outputList As ObservableCollection(Of BaseClassData) = New ObservableCollection(Of BaseClassData)
        Try
            If Not IsNothing(_unFilteredList) AndAlso _unFilteredList.Count > 0 Then
                If filterString = "" Then
                    Return New ObservableCollection(Of BaseClassData)(_unFilteredList)
                Else
                    Dim newList As List(Of BaseClassData) = _unFilteredList
                    Dim tkn1 As New Tokenizer(filterString)
                    Dim tkns1 As IEnumerable(Of Token) = tkn1.Tokenize

                    Dim parser As New Parser(tkns1, newList)
                    newList = parser.Filter
                    If newList.Count > 0 Then
                        newList = (From lne As BaseClassData In newList Select lne).Distinct.ToList
                    End If
                    Dim outputList2 As ObservableCollection(Of BaseClassData) = New ObservableCollection(Of BaseClassData)(newList)
                    Return outputList2
                End If
            End If
        Catch ex As Exception

        End Try
        Return outputList
    End Function

    ''' <summary>
    ''' Same as getFilteredObservableCollection, but an empty filter string returns the base list
    ''' instance itself, so changing the result changes the base list.
    ''' </summary>
    Public Function getFilteredList(filterString As String) As List(Of BaseClassData)
        Dim outputList As List(Of BaseClassData) = New List(Of BaseClassData)
        Try
            If Not IsNothing(_unFilteredList) AndAlso _unFilteredList.Count > 0 Then
                If filterString = "" Then
                    Return _unFilteredList
                Else
                    Dim newList As List(Of BaseClassData) = _unFilteredList
                    Dim tkn1 As New Tokenizer(filterString)
                    Dim tkns1 As IEnumerable(Of Token) = tkn1.Tokenize

                    Dim parser As New Parser(tkns1, newList)
                    newList = parser.Filter
                    If newList.Count > 0 Then
                        newList = (From lne As BaseClassData In newList Select lne).Distinct.ToList
                    End If
                    Return newList
                End If
            End If
        Catch ex As Exception

        End Try
        Return outputList
    End Function

    ''' <summary>
    ''' First refreshes the base list from the parent, then picks the query path (full text,
    ''' in-memory, or database with in-memory rest), shows the result through the parent's
    ''' reSetOverview, and finally rebuilds the filter button panel with a result count.
    ''' </summary>
    Private Sub SetActiveFilters(ByRef filterString As String, Optional getAllResults As Boolean = False)
        Dim stopwatch As Stopwatch = New Stopwatch
        stopwatch.Start()
        Dim overviewCount As Integer = -1
        Try

            If Not IsNothing(_parent) Then
                ' Either copies the rows the grid shows now, or reloads the whole type through
                ' getObjectList; an empty grid also gets the reloaded list shown at once.
                If _usedgvOverViewAsUnfilteredList Then
                    Dim ovc As ObservableCollection(Of BaseClassData) = CType(_parent.dgvOverView, ObservableCollection(Of BaseClassData))
                    Me._unFilteredList = New List(Of BaseClassData)(ovc)
                ElseIf _parent.dgvoverview.count = 0 Then
                    _unFilteredList = ObjectCreationManager.getObjectList(_parent.OverViewType, _RootNameSpace, False, False, False)
                    _parent.reSetOverview(_unFilteredList, False)
                Else
                    _unFilteredList = ObjectCreationManager.getObjectList(_parent.OverViewType, _RootNameSpace, False, False, False)
                End If
            End If


            ' AndAlso binds tighter than OrElse, so this is (base list non-empty) OrElse full-text
            ' mode; full-text search runs even when nothing is loaded locally.
            If Not IsNothing(_unFilteredList) AndAlso _unFilteredList.Count > 0 OrElse _fullTextMode Then
                If filterString = "" Then
                    _parent.reSetOverview(_unFilteredList, False)
                Else
                    Dim newList As List(Of BaseClassData) = _unFilteredList

                    Dim ovType As Type = _parent.OverViewType

                    If IsNothing(ovType) Then
                        If _unFilteredList.Count <= 0 Then
                            ovType = Nothing
                        Else
                            ovType = _unFilteredList(0).GetType
                        End If
                    End If

                    If IsNothing(ovType) Then
                        ' Leaving the Try skips the result display but still rebuilds the filter
                        ' buttons, without a count label since overviewCount stays -1.
                        Exit Try
                    End If

                    If _fullTextMode Then
                        ' The non-full-text filters are embedded in a SQL string literal, so
                        ' single quotes are doubled, e.g. "Name = 'A'" is appended as ",
                        ' @AdditionalWhere = N'Name = ''A'''".
                        Dim additionalWhere As String = BuildFilterString(filterStringOptions.GetPreFullTextFilters, ovType).Replace("'", "''")
                        If Not additionalWhere = "" Then
                            filterString = filterString & ", @AdditionalWhere = N'" & additionalWhere & "'"
                            LogManager.logDebug("Build filterString: " & filterString, True, Nothing)
                        End If
                        newList = ObjectCreationManager.GetObjectsByQuery(ovType, filterString, _RootNameSpace, "", IsolationLevel.ReadCommitted)
                        ' Filters without a valid database field are then applied in memory to the
                        ' query result, with "%" signs removed from them first.
                        Dim fullTextFilter As String = BuildFilterString(filterStringOptions.GetAdditionalFullTextFilters, ovType)
                        If Not fullTextFilter = "" Then
                            Dim aTkn As New Tokenizer(fullTextFilter.Replace("%", ""))
                            Dim tkns As IEnumerable(Of Token) = aTkn.Tokenize
                            Dim parser As New Parser(tkns, newList)
                            newList = parser.Filter
                        End If
                    Else
                        Dim tkn As New Tokenizer(filterString)
                        Dim tkns As IEnumerable(Of Token) = tkn.Tokenize
                        Dim parser As New Parser(tkns, newList)
                        newList = parser.Filter
                        ' The in-memory search over the loaded list runs first; the database is
                        ' only queried when it finds nothing or all results were requested.
                        If IsNothing(newList) OrElse newList.Count = 0 OrElse getAllResults Then
                            If ObjectCreationManager.checkForValidSearchFields(ovType, tkns, _RootNameSpace) Then
                                ' When every field in the filter is a valid search field of the
                                ' type, the whole filter runs on the database, with "= NULL"
                                ' rewritten as "IS NULL".
                                newList = ObjectCreationManager.getListByFilter(filterString.Replace("= NULL", "IS NULL"), ovType, _RootNameSpace)
                            Else
                                ' Otherwise only the valid part is sent to the database, and the
                                ' complete filter is then applied in memory to that result, so
                                ' fields unknown to the database are still checked.
                                Dim ValidFilterList As List(Of BaseClassData) = ObjectCreationManager.getListByFilter(BuildFilterString(filterStringOptions.OnlyValid, ovType), ovType, _RootNameSpace)
                                ' Without a database result the whole table is reloaded as the new
                                ' base list, and getAllResults is reset so the "more results"
                                ' button appears again.
                                If IsNothing(ValidFilterList) And Not _resetUnFilteredList Then
                                    getAllResults = False
                                    _unFilteredList = ObjectCreationManager.getObjectList(ovType, _RootNameSpace, False, True, False)
                                    ValidFilterList = _unFilteredList
                                ElseIf Not IsNothing(ValidFilterList) AndAlso ValidFilterList.Count > 2000 Then
                                    ' Choosing No leaves the method before the display and button
                                    ' panel are touched, so the previous result stays visible.
                                    If MessageBox.Show("Möchten Sie über 2000 Datensätze von Tabelle " & DBs.DataBaseManager.translateTableName(ovType.Name, "") & " durchsuchen? Dies kann extrem lange dauern. Wenn möglich, schränken Sie die zu durchsuchenden Elemente durch das Datum weiter ein.", "Suche fortsetzen?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                                        Exit Sub
                                    End If
                                End If
                                Dim aTkn As New Tokenizer(BuildFilterString(filterStringOptions.OnlyInvalid, ovType))
                                Dim aTkns As IEnumerable(Of Token) = aTkn.Tokenize
                                ' An empty database result falls back to the base list for the
                                ' in-memory pass.
                                If IsNothing(ValidFilterList) OrElse ValidFilterList.Count = 0 Then
                                    ValidFilterList = _unFilteredList
                                End If
                                Dim parser2 As New Parser(tkns, ValidFilterList)
                                newList = parser2.Filter

                            End If
                        End If
                    End If
                    If Not IsNothing(newList) AndAlso newList.Count > 0 Then
                        newList = (From lne As BaseClassData In newList Select lne).Distinct.ToList
                    End If
                    _parent.reSetOverview(newList, False)
                    ' Kept for the result count label built below.
                    overviewCount = newList.Count
                End If

            ElseIf _resetUnFilteredList AndAlso (IsNothing(_unFilteredList) OrElse _unFilteredList.Count = 0) AndAlso Not IsNothing(_parent.OverViewType) Then
                _unFilteredList = ObjectCreationManager.getObjectList(_parent.OverViewType, _RootNameSpace, False, False, False)
                _parent.reSetOverview(_unFilteredList, False)
            ElseIf _resetUnFilteredList Then
                _parent.reSetOverview(_unFilteredList, False)
            End If

        Catch ex As Exception
            ' Returning here also skips the rebuild of the filter buttons.
            LogManager.logError(ex, "Der Filter " & filterString & " konnte nicht gesetzt werden: ", True, True)
            Return
        End Try

        Try
            If IsNothing(spCurrentFilters) Then Exit Try
            Me.spCurrentFilters.Children.Clear()
            ' One removable button per active filter, except an empty full-text filter; the Tag
            ' "FilterTag:<tag>" is what RemoveFilter later parses.
            For Each filter In ActiveFilters.Values
                If filter.Tag = "FullTextSearch" AndAlso String.IsNullOrEmpty(filter.Value) Then
                    Continue For
                End If
                Dim btn As New Button
                btn.Style = styleFilterBtn
                btn.ContentTemplate = contentTemplateFilterBtn
                ' Values longer than 20 characters are cut, e.g. a 25-character value shows its
                ' first 20 characters plus "..."; the tooltip keeps the full value.
                btn.Content = filter.Label & If(String.IsNullOrEmpty(filter.Value), "", ": " & If(filter.Value.Length <= 20, filter.Value, filter.Value.Substring(0, 20) & "...")) & If(filter.LabelAddendum = "", "", " (" & filter.LabelAddendum & ")")
                btn.ToolTip = filter.Label & ": " & filter.Value & If(filter.LabelAddendum = "", "", " (" & filter.LabelAddendum & ")")
                btn.Tag = FILTERTAG & ":" & filter.Tag
                AddHandler btn.Click, AddressOf RemoveFilter
                Me.spCurrentFilters.Children.Add(btn)
            Next
            ' The "more results" button is offered only after a non-empty, non-full-text search
            ' without getAllResults, and shows how many loaded elements were searched.
            If getAllResults = False And filterString <> "" And _fullTextMode = False Then
                Dim btn As New Button
                btn.Style = styleFilterBtn
                btn.ContentTemplate = contentTemplateFilterBtn
                btn.Content = "Weitere Suchergebnisse (" & CType(_unFilteredList.Count, String) & " Elemente durchsucht)"
                btn.Tag = GetAllTag
                AddHandler btn.Click, AddressOf RemoveFilter
                Me.spCurrentFilters.Children.Add(btn)
            End If

            If overviewCount >= 0 Then
                Dim timeStamp = ""

                ' E.g. 1 gives " 1 Ergebnis" and 42 gives " 42 Ergebnisse"; elapsed time is
                ' appended only from one minute ("(1 min. 5 sec.)") or above ten seconds ("(12
                ' sec.)").
                timeStamp = " " & overviewCount & If(overviewCount = 1, " Ergebnis", " Ergebnisse")
                If Not IsNothing(stopwatch) AndAlso stopwatch.IsRunning Then
                    stopwatch.Stop()
                    Dim ts = stopwatch.Elapsed
                    If ts.Minutes > 0 Then
                        timeStamp = timeStamp & " (" & String.Format("{0} min. {1} sec.)", ts.Minutes, ts.Seconds)
                    ElseIf ts.Seconds > 10 Then
                        timeStamp = timeStamp & " (" & String.Format("{0} sec.)", ts.Seconds)
                    End If

                    If ActiveFilters.Values.Count = 1 Then
                        Dim theFilter = ActiveFilters.Values.First
                        ' A full-text query is logged only up to the character before its first
                        ' "@", plus any "BusinessDoc =" part, followed by the searched value.
                        If theFilter.Tag = "FullTextSearch" AndAlso theFilter.Query.Contains("@") Then
                            LogManager.logDebug(theFilter.Query.Substring(0, theFilter.Query.IndexOf("@") - 1) & If(theFilter.Query.Contains("BusinessDoc ="), ", " & theFilter.Query.Substring(theFilter.Query.IndexOf("BusinessDoc =")), "") & ", Value = '" & theFilter.Value & "': " & timeStamp, True, Nothing)
                        Else
                            LogManager.logDebug(theFilter.Tag & ": " & timeStamp & " - " & theFilter.Query, True, Nothing)
                        End If
                    End If
                End If

                Me.spCurrentFilters.Children.Add(New Label With {.Content = timeStamp})
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error setting Filter GUI.", True, True)
        Finally
            If Not IsNothing(stopwatch) AndAlso stopwatch.IsRunning Then
                stopwatch.Stop()
                stopwatch.Reset()
                stopwatch = Nothing
            End If
        End Try
    End Sub

#End Region

#Region "recursive functions"
    ''' <summary>
    ''' Walks the same container tree as RecursiveGetFilter and, on each leaf control whose Tag
    ''' contains "FilterTag:" plus fLabel (culture-aware, case-insensitive), sets setFilterValue or,
    ''' when it is Nothing, clears the control; containment matching means "Date" also hits a tag
    ''' with "FilterTag:DateFrom".
    ''' </summary>
    Private Sub RecursivSetOrRemoveFilter(ByRef parentElement As Object, ByRef fLabel As String, ByRef setFilterValue As Object, Optional keepFilter As Boolean = False)
        Dim uiColl As UIElementCollection = Nothing
        If (IsNothing(parentElement) Or IsNothing(_parent)) Then Exit Sub
        If parentElement.GetType.Equals(GetType(Grid)) Then
            uiColl = CType(parentElement, Grid).Children
        ElseIf GetType(Panel).IsAssignableFrom(parentElement.GetType) Then
            uiColl = CType(parentElement, Panel).Children
        ElseIf parentElement.GetType.Equals(GetType(StackPanel)) Then
            uiColl = CType(parentElement, StackPanel).Children
        ElseIf parentElement.GetType.Equals(GetType(DockPanel)) Then
            uiColl = CType(parentElement, DockPanel).Children
        ElseIf parentElement.GetType.Equals(GetType(Expander)) AndAlso Not IsNothing(parentElement.content) Then
            Dim expd As Expander = CType(parentElement, Expander)
            If expd.Content.GetType.Equals(GetType(StackPanel)) Then
                uiColl = CType(expd.Content.children, UIElementCollection)
            ElseIf GetType(Panel).IsAssignableFrom(expd.Content.GetType) Then
                uiColl = CType(expd.Content.children, UIElementCollection)
            ElseIf expd.Content.GetType.Equals(GetType(Grid)) Then
                uiColl = CType(expd.Content.children, UIElementCollection)
            End If
        ElseIf parentElement.GetType.Equals(GetType(GroupBox)) Then
            Dim grpBox As GroupBox = CType(parentElement, GroupBox)
            If grpBox.Content.GetType.Equals(GetType(StackPanel)) OrElse
                grpBox.Content.GetType.Equals(GetType(Grid)) Then
                uiColl = CType(grpBox.Content.children, UIElementCollection)
            ElseIf GetType(Panel).IsAssignableFrom(grpBox.Content.GetType) Then
                uiColl = CType(grpBox.Content.children, UIElementCollection)
            End If
        End If

        If Not IsNothing(uiColl) Then
            For Each item In uiColl
                RecursivSetOrRemoveFilter(item, fLabel, setFilterValue, keepFilter)
            Next
        ElseIf Not IsNothing(parentElement.Tag) Then
            Dim culInf As Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
            If parentElement.GetType.Equals(GetType(CheckBox)) Then
                Dim filterCheck = CType(parentElement, CheckBox)
                If culInf.CompareInfo.IndexOf(filterCheck.Tag, FILTERTAG & ":" & fLabel, CompareOptions.IgnoreCase) >= 0 Then
                    If Not IsNothing(setFilterValue) Then
                        ' The value string is parsed as a Boolean ("True" or "False") into
                        ' IsChecked.
                        Boolean.TryParse(CType(setFilterValue, String), filterCheck.IsChecked)
                    ElseIf filterCheck.IsChecked = (Not CStr(filterCheck.Tag).Contains(FILTERVALUE & ":False")) Then
                        filterCheck.IsChecked = Not filterCheck.IsChecked
                    Else
                        Return
                    End If
                End If
            ElseIf parentElement.GetType.Equals(GetType(RadioButton)) Then
                Dim filterCheck = CType(parentElement, RadioButton)
                If culInf.CompareInfo.IndexOf(filterCheck.Tag, FILTERTAG & ":" & fLabel, CompareOptions.IgnoreCase) >= 0 Then
                    If Not IsNothing(setFilterValue) Then
                        Boolean.TryParse(CType(setFilterValue, String), filterCheck.IsChecked)
                    ElseIf filterCheck.IsChecked Then
                        ' Removing a radio filter only unchecks it; no other button in the group
                        ' gets selected.
                        filterCheck.IsChecked = False
                    Else
                        Return
                    End If
                End If
            ElseIf parentElement.GetType.Equals(GetType(DatePicker)) Then
                Dim filterDate = CType(parentElement, DatePicker)
                If culInf.CompareInfo.IndexOf(filterDate.Tag, FILTERTAG & ":" & fLabel, CompareOptions.IgnoreCase) >= 0 Then
                    If Not IsNothing(setFilterValue) Then
                        filterDate.Text = setFilterValue.ToString
                    ElseIf Not String.IsNullOrEmpty(filterDate.Text) Then
                        filterDate.Text = ""
                    Else
                        Return
                    End If
                End If
            ElseIf parentElement.GetType.Equals(GetType(TextBox)) Then
                Dim filterText = CType(parentElement, TextBox)
                If culInf.CompareInfo.IndexOf(filterText.Tag, FILTERTAG & ":" & fLabel, CompareOptions.IgnoreCase) >= 0 Then
                    If Not IsNothing(setFilterValue) Then
                        ' With keepFilter an existing text is extended, e.g. "A" plus value "B"
                        ' gives "A|B", which AddFilter splits into OR-joined queries.
                        If keepFilter Then

                            If String.IsNullOrEmpty(filterText.Text) Then
                                filterText.Text = setFilterValue.ToString
                            Else
                                filterText.Text = filterText.Text & "|" & setFilterValue.ToString
                            End If
                        Else
                            filterText.Text = setFilterValue.ToString
                        End If

                    ElseIf Not String.IsNullOrEmpty(filterText.Text) Then
                        filterText.Text = ""
                    Else
                        Return
                    End If
                End If
            ElseIf parentElement.GetType.Equals(GetType(ComboBox)) Then
                Dim filterCombo = CType(parentElement, ComboBox)
                If culInf.CompareInfo.IndexOf(filterCombo.Tag, FILTERTAG & ":" & fLabel, CompareOptions.IgnoreCase) >= 0 Then
                    If Not IsNothing(setFilterValue) Then
                        ' The value is set as a string, so the SelectedValue items must compare
                        ' equal to that string to be selected.
                        filterCombo.SelectedValue = setFilterValue.ToString
                    Else
                        filterCombo.SelectedValue = Nothing
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk from parentElement that calls AddFilter for each leaf control holding a
    ''' filter value; here GroupBox and Expander content is descended only when it is a StackPanel
    ''' or Grid.
    ''' </summary>
    Private Sub RecursiveGetFilter(ByRef parentElement As Object)
        Dim uiColl As UIElementCollection = Nothing
        If Not IsNothing(parentElement) Then
            If parentElement.GetType.Equals(GetType(Grid)) Then
                uiColl = CType(parentElement, Grid).Children
            ElseIf GetType(Panel).IsAssignableFrom(parentElement.GetType) Then
                uiColl = CType(parentElement, Panel).Children
            ElseIf parentElement.GetType.Equals(GetType(StackPanel)) Then
                uiColl = CType(parentElement, StackPanel).Children
            ElseIf parentElement.GetType.Equals(GetType(DockPanel)) Then
                uiColl = CType(parentElement, DockPanel).Children
            ElseIf parentElement.GetType.Equals(GetType(GroupBox)) Then
                Dim grpBox As GroupBox = CType(parentElement, GroupBox)
                If grpBox.Content.GetType.Equals(GetType(StackPanel)) Then
                    uiColl = CType(grpBox.Content.children, UIElementCollection)
                ElseIf grpBox.Content.GetType.Equals(GetType(Grid)) Then
                    uiColl = CType(grpBox.Content.children, UIElementCollection)
                End If
            ElseIf parentElement.GetType.Equals(GetType(Expander)) Then
                Dim expd As Expander = CType(parentElement, Expander)
                If Not IsNothing(expd.Content) Then
                    If expd.Content.GetType.Equals(GetType(StackPanel)) Then
                        uiColl = CType(expd.Content.children, UIElementCollection)
                    ElseIf expd.Content.GetType.Equals(GetType(Grid)) Then
                        uiColl = CType(expd.Content.children, UIElementCollection)
                    End If
                End If
            End If

            If Not IsNothing(uiColl) Then
                For Each item In uiColl
                    RecursiveGetFilter(item)
                Next
            Else
                If parentElement.GetType.Equals(GetType(CheckBox)) Then
                    Dim filterCheck = CType(parentElement, CheckBox)
                    ' A tag with FilterValue:False filters while the box is not ticked.
                    If filterCheck.IsChecked = (Not CStr(filterCheck.Tag).Contains(FILTERVALUE & ":False")) AndAlso Not String.IsNullOrEmpty(filterCheck.Tag) Then
                        ' A tick passes no text, so the stored filter has no value and AddFilter
                        ' appends "FilterValue:true" to its complete tag.
                        AddFilter(filterCheck.Tag, Nothing)
                    End If
                ElseIf parentElement.GetType.Equals(GetType(RadioButton)) Then
                    Dim filterCheck = CType(parentElement, RadioButton)
                    If filterCheck.IsChecked AndAlso Not String.IsNullOrEmpty(filterCheck.Tag) Then
                        AddFilter(filterCheck.Tag, Nothing)
                    End If
                ElseIf parentElement.GetType.Equals(GetType(DatePicker)) Then
                    Dim filterDate = CType(parentElement, DatePicker)
                    If Not String.IsNullOrEmpty(filterDate.Text) AndAlso Not String.IsNullOrEmpty(filterDate.Tag) Then
                        AddFilter(filterDate.Tag, filterDate.Text)
                    End If
                ElseIf parentElement.GetType.Equals(GetType(ComboBox)) Then
                    Dim filterCombo = CType(parentElement, ComboBox)
                    If Not IsNothing(filterCombo.SelectedValue) Then
                        If filterCombo.SelectedValue.GetType Is GetType(String) AndAlso Not String.IsNullOrEmpty(CType(filterCombo.SelectedValue, String)) AndAlso Not String.IsNullOrEmpty(filterCombo.Tag) Then
                            ' The shown combo text becomes the label addendum; an Integer value is
                            ' passed as its string form, e.g. 5 becomes "5".
                            AddFilter(filterCombo.Tag, filterCombo.SelectedValue, filterCombo.Text)
                        ElseIf TypeOf filterCombo.SelectedValue Is Integer Then
                            AddFilter(filterCombo.Tag, CType(filterCombo.SelectedValue, Integer), filterCombo.Text)
                        ElseIf TypeOf filterCombo.SelectedItem Is ObjectType Then
                            Dim filObject As ObjectType = CType(filterCombo.SelectedValue, ObjectType)
                            AddFilter(filterCombo.Tag, filObject.typeText)
                        End If
                    End If
                ElseIf parentElement.GetType.Equals(GetType(TextBox)) Then
                    Dim filterText = CType(parentElement, TextBox)
                    ' Text is trimmed first, so whitespace-only input adds no filter.
                    If Not String.IsNullOrEmpty(filterText.Text.Trim) AndAlso Not filterText.Text = DefaultSearchText AndAlso Not String.IsNullOrEmpty(filterText.Tag) Then
                        AddFilter(filterText.Tag, filterText.Text.Trim)
                    End If
                    ' Adding again is harmless, because AddFilter replaces any earlier entry with
                    ' the same tag.
                    If forceFullTextSearch AndAlso filterText.Tag.Contains("FullTextSearch") Then
                        AddFilter(filterText.Tag, filterText.Text.Trim)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses completeTag, fills the query placeholders from text and stores the result in
    ''' ActiveFilters under its FilterTag, replacing any filter with the same tag; FilterQuery and
    ''' FilterLabel must be present, and FilterTag is read directly.
    ''' </summary>
    Public Sub AddFilter(ByRef completeTag As String, ByRef text As String, Optional filterLabelAddendum As String = "")
        If String.IsNullOrEmpty(completeTag) Then Exit Sub
        If String.IsNullOrEmpty(text) Then text = ""
        ' Single quotes and backslashes are removed from the value after sanitising, because it is
        ' inserted straight into the query text.
        text = HelperClasses.StringHelper.SanitizeForSQL(text)
        text = text.Replace("'", "").Replace("\", "")

        Dim Filterdict As Dictionary(Of String, String) = HelperClasses.StringHelper.getDictionaryFromString(completeTag, ";", ":")
        If Not Filterdict.ContainsKey(FILTERQUERY) OrElse Not Filterdict.ContainsKey(FILTERLABEL) Then
            LogManager.logDebug(completeTag & " ist kein gültiger Filterquery.", True, Nothing)
            Exit Sub
        End If

        Dim fQuery = Filterdict(FILTERQUERY)
        Dim fLabel = Filterdict(FILTERLABEL)
        Dim fTag = Filterdict(FILTERTAG)

        If fQuery.Contains(PLACEHOLDER_TEXT) Or fQuery.Contains(PLACEHOLDER_NUMERIC) Then
            Dim wrQuery As String = ""
            ' Multiple values split on "|" build one query per value joined with " Or ", e.g.
            ' "Name LIKE '%{TEXT}%'" with "a|b" gives "Name LIKE '%a%' Or Name LIKE '%b%'"; a
            ' non-numeric part puts " - 1" in place of the numeric placeholder.
            If text.Contains("|") Then
                Dim texts() As String = text.Split("|"c)
                Dim first As Boolean = True
                For Each textP In texts
                    Dim aWrQuery = fQuery.Replace(PLACEHOLDER_TEXT, textP)
                    If IsNumeric(textP) Then
                        aWrQuery = aWrQuery.Replace(PLACEHOLDER_NUMERIC, textP)
                    Else
                        aWrQuery = aWrQuery.Replace(PLACEHOLDER_NUMERIC, " - 1")
                    End If
                    wrQuery = wrQuery & If(first, "", " Or ") & aWrQuery
                    first = False
                Next
            End If

            If Not wrQuery = "" Then
                fQuery = wrQuery
            Else
                ' For a single value, non-numeric text puts 999999 in place of the numeric
                ' placeholder, e.g. "Id = {NUMERIC}" with "abc" gives "Id = 999999".
                If IsNumeric(text) Then
                    fQuery = fQuery.Replace(PLACEHOLDER_NUMERIC, text)
                Else
                    fQuery = fQuery.Replace(PLACEHOLDER_NUMERIC, "999999")
                End If
                If fTag.ToUpper = "FullTextSearch".ToUpper Then
                    text = text
                End If
                fQuery = fQuery.Replace(PLACEHOLDER_TEXT, text)
            End If

        End If

        If ActiveFilters.ContainsKey(fTag) Then
            ActiveFilters.Remove(fTag)
        End If

        Dim completeTagOutput As String = completeTag
        ' Appending FilterValue makes the tag parseable by getFiltersFromFilterString, which
        ' requires that key; empty text is stored as "FilterValue:true".
        If Not completeTag.Contains(FILTERVALUE) Then
            completeTagOutput = completeTagOutput & ";" & FILTERVALUE & ":" & If(String.IsNullOrEmpty(text), "true", text)
        End If

        ActiveFilters.Add(fTag, New Filter With {.Query = fQuery, .Tag = fTag, .Value = If(String.IsNullOrEmpty(text), Nothing, text), .CompleteTag = completeTagOutput, .Label = fLabel, .LabelAddendum = filterLabelAddendum})
    End Sub

#End Region

    ''' <summary>
    ''' Returns True only for a non-empty string that contains "FilterTag:" and is not itself a key
    ''' of ActiveFilters; the keys are the bare tag values.
    ''' </summary>
    Private Function IsNotAddedFilter(ByRef tag As String)
        If Not String.IsNullOrEmpty(tag) Then
            If tag.Contains(FILTERTAG & ":") AndAlso Not ActiveFilters.ContainsKey(tag) Then
                Return True

            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' E.g. "Id" with "1|2|3" gives " AND Id IN  (1,2,3) " and with "5" gives " AND Id =  5"; blank
    ''' input gives "", and values are inserted as given, without quotes.
    ''' </summary>
    Public Shared Function sqlAddSelectInList(ByRef columnName As String, textParameter As String) As String
        If String.IsNullOrWhiteSpace(textParameter) Then Return ""

        Dim SQL As String = ""
        If textParameter.Contains("|") Then
            SQL = " AND " & columnName & " IN  (" & textParameter.Replace("|", ",") & ") "
        Else
            SQL = " AND " & columnName & " =  " & textParameter
        End If
        Return SQL
    End Function

    ''' <summary>
    ''' Value type, so a Filter read from ActiveFilters is a copy and changing it does not change
    ''' the stored entry; CompleteTag is the serialised form used by getFilterStringFromFilters.
    ''' </summary>
    Public Structure Filter
        Public Property Tag As String
        Public Property Query As String
        Public Property Label As String
        Public Property Value As String
        Public Property CompleteTag As String
        Public Property LabelAddendum As String
    End Structure
End Class
