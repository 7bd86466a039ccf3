''' <summary>
''' Holds the program's settings, folder paths, connection strings and fixed search addresses as
''' shared fields that any code reads and writes directly, with no instance needed.
''' ReadSettingsFromDatabase fills the stored subset from the first row of the Options table and
''' substitutes a default wherever a column is null. SaveSettingsToDatabase writes a smaller subset
''' back with one UPDATE per column. Until the read runs, the fields hold only their initializers or
''' the type defaults (False, 0, Nothing). Because the updates carry no WHERE clause, Options is
''' treated as a single settings row.
''' </summary>
Public Class GlobalVariables

    'Flags 
    Public Shared g_bo_DeleteCookies_At_The_End, g_bo_DeleteHistory_At_The_End, g_bo_DeleteTempFiles_At_The_End, g_bo_DisplayCleaningSummaryAtTheEnd As Boolean
    Public Shared g_bo_Enable_Ads_Suppressor_From_Beginning, g_bo_Enable_DNT, g_bo_EndProgram, g_bo_Hide_message_about_saved_quote_location As Boolean
    Public Shared g_bo_ParentalControlEnabled, g_bo_Record_Visual_History_on_the_Parallel_Search_form As Boolean
    Public Shared g_boDisplayTextDescriptionsUnderButtons, g_boSuppressAds, g_boToolTip_FontBold, g_boToolTip_FontItalic As Boolean
    Public Shared g_boToolTip_FontName As String
    ''' <summary>
    ''' Declared Single, but the read path converts with CDbl and narrows to Single on assignment. A
    ''' null column gives 12.
    ''' </summary>
    Public Shared g_boToolTip_FontSize As Single
    Public Shared g_boToolTip_FontStrikethrough, g_boToolTip_FontUnderline As Boolean

    Public Shared g_con_string As String                           'database connection string
    Public Shared g_con_string_hosts As String
    Public Shared g_con_quotes_string As String
    Public Shared g_dtmAppStartTime As DateTime
    ''' <summary>
    ''' A null column loads as a fixed date in the past rather than DateTime.MinValue. Of these
    ''' four, only the compression date is written back by SaveSettingsToDatabase.
    ''' </summary>
    Public Shared g_dtm_Database_Last_Compression_Date, g_dtm_Date_Last_Load_Of_Ads_For_Favorites, g_dtm_Date_Last_Load_Of_Ads_For_AddSite, g_dtm_Date_Last_Load_Of_Sponsored_Groups As DateTime
    Public Shared g_l_Ads_Blocked As Integer
    Public Shared g_l_HelpHwnd, g_l_WaitBeforeFavoritesLoad As Long
    Public Shared g_lHelpFormTop, g_lHelpFormLeft, g_lHelpFormWidth, g_lHelpFormHeight As Long
    ''' <summary>
    ''' A null tooltip column loads as 0 for each of these.
    ''' </summary>
    Public Shared g_lToolTipBackgroundColor, g_lToolTipFontColor, g_lToolTipStyle As Integer
    Public Shared g_lToolTipVisibleTime, g_lToolTipDelayTime As Integer
    Public Shared g_lVideosFormTop, g_lVideosFormLeft, g_lVideosFormWidth, g_lVideosFormHeight As Long

    ''' <summary>
    ''' Not set by either method in this class.
    ''' </summary>
    Public Shared g_s_BlockedWords() As String
    Public Shared g_s_Folder_Application As String                              'path to the program folder
    Public Shared g_s_Folder_Databases As String = "C:\Development"           'path to the database folder - used in debug mode only - manually changed
    Public Shared m_QuotesDBShortName As String = "quotes.mdb"                 'quotes database file name (w/o path)
    Public Shared m_MZBDBShortName As String = "mzb.mdb"                       'shortcut keys database
    Public Shared g_s_DBPassword As String = ""
    Public Shared m_MZBDBPath As String = ""
    Public Shared g_s_Folder_CachePath As String
    Public Shared g_s_Folder_Comments, g_s_Folder_ExportAndImport, g_s_Folder_Icons, g_s_Folder_License, g_s_Folder_My_Screenshots, g_s_Folder_Presets, g_s_Folder_Plugins As String
    Public Shared g_s_Folder_Quotes, g_s_Folder_Quotes_Database, g_s_Folder_Saved_pages, g_s_Folder_Toolbar As String
    Public Shared g_s_Folder_Visual_History As String = ""
    Public Shared g_s_HardwareKey, g_s_Headers, g_s_InitialPassword, g_s_LicenceKey As String
    Public Shared g_s_ParallelSearch_Name1, g_s_ParallelSearch_Name2, g_s_ParallelSearch_String1, g_s_ParallelSearch_String2 As String
    Public Shared g_s_Password, g_s_PCPassword, g_s_ReferencesQueryString, g_s_Skin_Location, g_s_Skin_Name As String
    Public Shared g_s_TabsOverloadStrategy As String
    Public Shared g_sNickName As String
    ''' <summary>
    ''' Loaded from the column boReservedField1 and stays False when that column is null.
    ''' </summary>
    Public Shared g_bo_BookmarksBarVisible As Boolean = False
    Public Shared g_bo_InPrivate As Boolean = False

    Public Shared g_s_SearchEngineName As String = ""
    Public Shared g_s_SearchEngineQueryString As String = ""
    Public Shared g_s_ReferencesName As String = ""
    Public Shared g_s_Hosts_version As String = ""

    ''' <summary>
    ''' Declared without As, so its type comes from the project's inference settings. The {0} slot
    ''' takes a version string through String.Format, giving text shaped like g_userAgent.
    ''' </summary>
    Public Shared g_userAgentTemplate = "Mozilla/5.0 (Windows NT 6.1) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/{0} Safari/537.36"
    Public Shared g_userAgent As String = "Mozilla/5.0 (Windows NT 6.1) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/63.0.3239.94 Safari/537.36"

    ''' <summary>
    ''' Each address ends where the search term goes, so a full search address is the prefix
    ''' followed by the term.
    ''' </summary>
    Public Shared g_searchInGoogle As String = "http://www.google.com/search?q="
    Public Shared g_searchInBing As String = "http://www.bing.com/search?q="
    Public Shared g_searchInAmazon As String = "http://www.amazon.com/s/?url=search-alias%3Daps&field-keywords="
    Public Shared g_searchIneBay As String = "http://www.ebay.com/sch/i.html?_nkw="
    ''' <summary>
    ''' Here the term becomes the article path rather than a query value.
    ''' </summary>
    Public Shared g_searchInWikipedia As String = "http://en.wikipedia.org/wiki/"
    Public Shared g_searchInYouTube As String = "http://www.youtube.com/results?search_query="

    ''' <summary>
    ''' Declared without As, like g_userAgentTemplate.
    ''' </summary>
    Public Shared g_presetsPage = "http://dortelio.example/index.php?page=presets"
    Public Shared g_videosPage = "http://dortelio.example/videos.php"
    Public Shared g_helpPage = "http://dortelio.example/index.php?page=faq"
    Public Shared g_advertiseBusiness = "http://dortelio.example/index.php?page=advertising"

    ''' <summary>
    ''' Reads every Options row but uses only row 0, and an empty table leaves every field
    ''' unchanged. When useEOWPFlib is False, the theme step is skipped, so that line is the only
    ''' reason this method needs the EO.Wpf library.
    ''' </summary>
    Public Shared Sub ReadSettingsFromDatabase(Optional useEOWPFlib As Boolean = True)
        Dim db As New clsDB
        Dim sql As String = "SELECT * FROM Options;"
        Dim dtb As DataTable = db.SelectByQuery(sql)

        If dtb.Rows.Count > 0 Then
            ' These seven columns are read with no null check, so they must hold values, because
            ' DBNull cannot convert to Boolean.
            g_bo_DeleteCookies_At_The_End = dtb.Rows(0)("g_bo_DeleteCookies_At_The_End")
            g_bo_DeleteHistory_At_The_End = dtb.Rows(0)("g_bo_DeleteHistory_At_The_End")
            g_bo_DeleteTempFiles_At_The_End = dtb.Rows(0)("g_bo_DeleteTempFiles_At_The_End")
            g_bo_DisplayCleaningSummaryAtTheEnd = dtb.Rows(0)("g_bo_DisplayCleaningSummaryAtTheEnd")

            g_bo_Enable_Ads_Suppressor_From_Beginning = dtb.Rows(0)("g_bo_Enable_Ads_Suppressor_From_Beginning")
            g_bo_Enable_DNT = dtb.Rows(0)("g_bo_Enable_DNT")
            g_bo_ParentalControlEnabled = dtb.Rows(0)("g_bo_ParentalControlEnabled")
            g_bo_Record_Visual_History_on_the_Parallel_Search_form = IIf(dtb.Rows(0).IsNull("g_bo_Record_Visual_History_on_the_Parallel_Search_form"), False, dtb.Rows(0)("g_bo_Record_Visual_History_on_the_Parallel_Search_form"))  'it is null in databases generated with the previous versions

            ' g_s_ReferencesName is loaded from the column named g_bo_ReferencesQueryString and
            ' falls back to Google when it is null.
            g_s_ReferencesName = IIf(dtb.Rows(0).IsNull("g_bo_ReferencesQueryString"), "Google", dtb.Rows(0)("g_bo_ReferencesQueryString")) 'google is default
            g_dtm_Database_Last_Compression_Date = IIf(dtb.Rows(0).IsNull("g_dtm_Database_Last_Compression_Date"), #1/1/2001#, dtb.Rows(0)("g_dtm_Database_Last_Compression_Date")) 'date in the past
            g_dtm_Date_Last_Load_Of_Ads_For_Favorites = IIf(dtb.Rows(0).IsNull("g_dtm_Date_Last_Load_Of_Ads_For_Favorites"), #1/1/2001#, dtb.Rows(0)("g_dtm_Date_Last_Load_Of_Ads_For_Favorites")) 'date in the past
            g_dtm_Date_Last_Load_Of_Ads_For_AddSite = IIf(dtb.Rows(0).IsNull("g_dtm_Date_Last_Load_Of_Ads_For_AddSite"), #1/1/2001#, dtb.Rows(0)("g_dtm_Date_Last_Load_Of_Ads_For_AddSite")) 'date in the past
            g_dtm_Date_Last_Load_Of_Sponsored_Groups = IIf(dtb.Rows(0).IsNull("g_dtm_Date_Last_Load_Of_Sponsored_Groups"), #1/1/2001#, dtb.Rows(0)("g_dtm_Date_Last_Load_Of_Sponsored_Groups")) 'date in the past

            ' IIf evaluates both branches, so it is used only where nothing is parsed. If()
            ' short-circuits, so Int32.Parse runs only on a non-null value. For example, a stored
            ' "300" becomes 300, and non-numeric text throws.
            g_lToolTipBackgroundColor = IIf(dtb.Rows(0).IsNull("g_lToolTipBackgroundColor"), 0, dtb.Rows(0)("g_lToolTipBackgroundColor"))
            g_lToolTipFontColor = If(dtb.Rows(0).IsNull("g_lToolTipFontColor"), 0, Int32.Parse(dtb.Rows(0)("g_lToolTipFontColor")))
            g_lToolTipStyle = IIf(dtb.Rows(0).IsNull("g_lToolTipStyle"), 0, dtb.Rows(0)("g_lToolTipStyle"))
            g_lToolTipVisibleTime = If(dtb.Rows(0).IsNull("g_lToolTipVisibleTime"), 0, Int32.Parse(dtb.Rows(0)("g_lToolTipVisibleTime")))
            g_lToolTipDelayTime = If(dtb.Rows(0).IsNull("g_lToolTipDelayTime"), 0, Int32.Parse(dtb.Rows(0)("g_lToolTipDelayTime")))

            g_s_PCPassword = IIf(dtb.Rows(0).IsNull("g_s_PCPassword"), "", dtb.Rows(0)("g_s_PCPassword"))
            g_s_TabsOverloadStrategy = IIf(dtb.Rows(0).IsNull("g_s_TabsOverloadStrategy"), "Shrink", dtb.Rows(0)("g_s_TabsOverloadStrategy"))
            g_sNickName = IIf(dtb.Rows(0).IsNull("g_sNickName"), "", dtb.Rows(0)("g_sNickName"))
            ' The theme name is kept in sReservedField2 and defaults to Classic when null.
            If useEOWPFlib Then EO.Wpf.ThemeManager.AppTheme = IIf(dtb.Rows(0).IsNull("sReservedField2"), "Classic", dtb.Rows(0)("sReservedField2"))

            ' Boolean.Parse accepts "True" or "False" in any letter case. A stored Boolean
            ' converts to that text before parsing, and a null gives True here.
            g_boDisplayTextDescriptionsUnderButtons = If(dtb.Rows(0).IsNull("boDisplayTextDescriptionsUnderButtons"), True, Boolean.Parse(dtb.Rows(0)("boDisplayTextDescriptionsUnderButtons")))

            g_boToolTip_FontBold = If(dtb.Rows(0).IsNull("g_boToolTip_FontBold"), False, Boolean.Parse(dtb.Rows(0)("g_boToolTip_FontBold")))
            g_boToolTip_FontItalic = If(dtb.Rows(0).IsNull("g_boToolTip_FontItalic"), False, Boolean.Parse(dtb.Rows(0)("g_boToolTip_FontItalic")))
            g_boToolTip_FontName = IIf(dtb.Rows(0).IsNull("g_boToolTip_FontName"), "Courier", dtb.Rows(0)("g_boToolTip_FontName"))
            ' CDbl accepts a number or numeric text, for example "10.5" gives 10.5, and the result
            ' is then stored as Single.
            If dtb.Rows(0).IsNull("g_boToolTip_FontSize") Then
                g_boToolTip_FontSize = 12.0
            Else
                g_boToolTip_FontSize = CDbl(dtb.Rows(0)("g_boToolTip_FontSize"))
            End If
            g_boToolTip_FontStrikethrough = If(dtb.Rows(0).IsNull("g_boToolTip_FontStrikethrough"), False, Boolean.Parse(dtb.Rows(0)("g_boToolTip_FontStrikethrough")))
            g_boToolTip_FontUnderline = If(dtb.Rows(0).IsNull("g_boToolTip_FontUnderline"), False, Boolean.Parse(dtb.Rows(0)("g_boToolTip_FontUnderline")))

            If dtb.Rows(0).IsNull("boReservedField1") Then
                g_bo_BookmarksBarVisible = False
            Else
                g_bo_BookmarksBarVisible = Boolean.Parse(dtb.Rows(0)("boReservedField1"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs one UPDATE per column in the order shown, and each UPDATE sets that column on every row
    ''' of Options. Only a subset of the fields loaded by ReadSettingsFromDatabase is written here.
    ''' </summary>
    Public Shared Sub SaveSettingsToDatabase()
        Dim db As New clsDB

        ' Concatenating a Boolean yields its text, so the statement reads, for example, "UPDATE
        ' Options SET g_bo_Enable_DNT = True".
        db.Update("UPDATE Options SET g_bo_DeleteCookies_At_The_End = " & g_bo_DeleteCookies_At_The_End)
        db.Update("UPDATE Options SET g_bo_DeleteHistory_At_The_End = " & g_bo_DeleteHistory_At_The_End)
        db.Update("UPDATE Options SET g_bo_DeleteTempFiles_At_The_End = " & g_bo_DeleteTempFiles_At_The_End)
        db.Update("UPDATE Options SET g_bo_DisplayCleaningSummaryAtTheEnd = " & g_bo_DisplayCleaningSummaryAtTheEnd)
        db.Update("UPDATE Options SET g_bo_Enable_Ads_Suppressor_From_Beginning = " & g_bo_Enable_Ads_Suppressor_From_Beginning)
        db.Update("UPDATE Options SET g_bo_Enable_DNT = " & g_bo_Enable_DNT)
        db.Update("UPDATE Options SET g_bo_ParentalControlEnabled = " & g_bo_ParentalControlEnabled)
        db.Update("UPDATE Options SET g_bo_Record_Visual_History_on_the_Parallel_Search_form = " & g_bo_Record_Visual_History_on_the_Parallel_Search_form)

        ' The date becomes text through string concatenation and is wrapped in single quotes as a
        ' literal.
        db.Update("UPDATE Options Set g_dtm_Database_Last_Compression_Date = '" & g_dtm_Database_Last_Compression_Date & "'")

        ' Integers are concatenated unquoted, for example "... SET g_lToolTipStyle = 2".
        db.Update("UPDATE Options SET g_lToolTipBackgroundColor = " & g_lToolTipBackgroundColor)
        db.Update("UPDATE Options SET g_lToolTipFontColor = " & g_lToolTipFontColor)
        db.Update("UPDATE Options SET g_lToolTipStyle = " & g_lToolTipStyle)
        db.Update("UPDATE Options SET g_lToolTipVisibleTime = " & g_lToolTipVisibleTime)
        db.Update("UPDATE Options SET g_lToolTipDelayTime = " & g_lToolTipDelayTime)

        ' Doubling each single quote keeps the literal closed, for example O'Neil is sent as
        ' O''Neil.
        db.Update("UPDATE Options SET g_s_PCPassword = '" & Replace(g_s_PCPassword, "'", "''") & "'")
        db.Update("UPDATE Options SET g_s_TabsOverloadStrategy = '" & Replace(g_s_TabsOverloadStrategy, "'", "''") & "'")
        db.Update("UPDATE Options SET g_sNickName = '" & Replace(g_sNickName, "'", "''") & "'")

        ' Unlike the read, this step always runs, so saving always touches EO.Wpf's ThemeManager.
        ' The theme name is inserted without doubling quotes.
        db.Update("UPDATE Options SET sReservedField2 = '" & EO.Wpf.ThemeManager.AppTheme & "'")

        ' Stored as True or False text, which Boolean.Parse reads back in
        ' ReadSettingsFromDatabase.
        db.Update("UPDATE Options SET boDisplayTextDescriptionsUnderButtons = " & g_boDisplayTextDescriptionsUnderButtons)

    End Sub

End Class
