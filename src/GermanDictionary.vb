''' <summary>
''' German display texts for the program's technical names (tables, columns, ACL resources, binding
''' paths). A name ending in one of the Suffixes is translated as its stem plus the suffix's text.
''' Unknown names come back unchanged.
''' </summary>
Public Class GermanDictionary

    ''' <summary>
    ''' The member names are themselves the suffix texts, because suffixTexts is keyed by ToString,
    ''' which gives "_isnull" and "_not".
    ''' </summary>
    Public Enum Suffixes
        _isnull
        _not
    End Enum

    Private Shared ReadOnly suffixTexts As New Dictionary(Of String, String) From {
        {Suffixes._isnull.ToString, " (leer)"},
        {Suffixes._not.ToString, " (nicht)"}}

    ''' <summary>
    ''' Keys are matched without regard to case, so "SITEID" and "siteId" both give "Standort-ID".
    ''' </summary>
    Private Shared ReadOnly words As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Plate", "Platte"}, {"PlateID", "Platten-ID"}, {"PlateList", "Plattenbestand"},
        {"Stock", "Lager"}, {"StockLocation", "Lagerort"}, {"StockLocationID", "Lagerort-ID"},
        {"StockRotation", "Lagerbewegung"}, {"StockTaking", "Inventur"},
        {"Production", "Produktion"}, {"ProductionLocation", "Produktionsort"},
        {"MaterialType", "Materialart"}, {"Article", "Artikel"}, {"ArticleID", "Artikel-ID"},
        {"ArticleGroup", "Artikelgruppe"}, {"ArticleNo", "Artikelnummer"},
        {"Transport", "Transport"}, {"Site", "Standort"}, {"SiteID", "Standort-ID"},
        {"OriginSiteID", "Herkunftsstandort"}, {"TargetSiteID", "Zielstandort"},
        {"Users", "Benutzer"}, {"UsersID", "Benutzer-ID"}, {"UserGroup", "Benutzergruppe"},
        {"ACL", "Berechtigung"}, {"Statistics", "Statistiken"}, {"Procedures", "Prozeduren"},
        {"Views", "Ansichten"}, {"Dashboard", "Dashboard"}, {"Dashboard_Extensive", "Dashboard (erweitert)"},
        {"AutoUpdater", "Automatische Aktualisierung"}, {"ManualUpdater", "Manuelle Aktualisierung"},
        {"Cost", "Kosten"}, {"PrintRelation", "Druckzuordnung"}, {"UNCPath", "Pfad"},
        {"archived", "archiviert"}, {"complete", "abgeschlossen"},
        {"reservedComment", "Reservierung"}, {"deletedComment", "Löschgrund"}, {"comment", "Kommentar"},
        {"foreignMaterial", "Fremdmaterial"}, {"isInactive", "inaktiv"},
        {"name", "Name"}, {"surName", "Nachname"}, {"description", "Beschreibung"},
        {"createTime", "Erstellt am"}, {"modifyTime", "Geändert am"}, {"createdBy", "Erstellt von"},
        {"modifiedBy", "Geändert von"}, {"Amount", "Anzahl"}, {"Quantity", "Menge"},
        {"Weight", "Gewicht"}, {"TotalWeight", "Gesamtgewicht"}, {"Capacity", "Kapazität"},
        {"MinimumAmount", "Mindestbestand"}, {"CountPlates", "Anzahl Platten"},
        {"TotalValue", "Gesamtwert"}, {"ValuationDate", "Bewertungsdatum"},
        {"sizeX", "Länge"}, {"sizeY", "Breite"}, {"sizeZ", "Stärke"}, {"measuredZ", "gemessene Stärke"},
        {"PalletNo", "Palettennummer"}, {"apzno", "APZ-Nummer"}, {"Price", "Preis"},
        {"PackageNumber", "Paketnummer"}, {"DeliveryService", "Versanddienst"},
        {"Year", "Jahr"}, {"Month", "Monat"}, {"Date", "Datum"}}

    ''' <summary>
    ''' Suffixes are removed one at a time by recursion, so they can stack. For example,
    ''' "Plate_isnull_not" becomes translate("Plate_isnull") plus " (nicht)", which gives "Platte
    ''' (leer) (nicht)". Suffix matching ignores case. An unknown stem stays as it is, so "foo_not"
    ''' becomes "foo (nicht)".
    ''' </summary>
    Public Shared Function translate(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then Return text
        For Each suffix In suffixTexts
            ' The length test keeps a bare suffix from being stripped to an empty stem. "_not"
            ' alone finds no word and comes back unchanged.
            If text.EndsWith(suffix.Key, StringComparison.OrdinalIgnoreCase) AndAlso text.Length > suffix.Key.Length Then
                Return translate(text.Substring(0, text.Length - suffix.Key.Length)) & suffix.Value
            End If
        Next
        Dim translated As String = Nothing
        ' Trimming affects only the lookup. A name that is not found is returned with its original
        ' spaces.
        If words.TryGetValue(text.Trim, translated) Then Return translated
        Return text
    End Function

End Class
