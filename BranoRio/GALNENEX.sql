-- Schema of the settings database GALNENEX.mdb, with the row that a first start reads.
-- The program creates the database from this script when the file is missing.
CREATE TABLE Options (
    g_bo_DeleteCookies_At_The_End BIT,
    g_bo_DeleteHistory_At_The_End BIT,
    g_bo_DeleteTempFiles_At_The_End BIT,
    g_bo_DisplayCleaningSummaryAtTheEnd BIT,
    g_bo_Enable_Ads_Suppressor_From_Beginning BIT,
    g_bo_Enable_DNT BIT,
    g_bo_ParentalControlEnabled BIT,
    g_bo_Record_Visual_History_on_the_Parallel_Search_form BIT,
    g_bo_ReferencesQueryString TEXT(255),
    g_dtm_Database_Last_Compression_Date DATETIME,
    g_dtm_Date_Last_Load_Of_Ads_For_Favorites DATETIME,
    g_dtm_Date_Last_Load_Of_Ads_For_AddSite DATETIME,
    g_dtm_Date_Last_Load_Of_Sponsored_Groups DATETIME,
    g_lToolTipBackgroundColor LONG,
    g_lToolTipFontColor LONG,
    g_lToolTipStyle LONG,
    g_lToolTipVisibleTime LONG,
    g_lToolTipDelayTime LONG,
    g_s_PCPassword TEXT(255),
    g_s_TabsOverloadStrategy TEXT(255),
    g_sNickName TEXT(255),
    boDisplayTextDescriptionsUnderButtons BIT,
    g_boToolTip_FontBold BIT,
    g_boToolTip_FontItalic BIT,
    g_boToolTip_FontName TEXT(255),
    g_boToolTip_FontSize DOUBLE,
    g_boToolTip_FontStrikethrough BIT,
    g_boToolTip_FontUnderline BIT,
    g_s_HotKeySymbol TEXT(255),
    boReservedField1 BIT,
    boReservedField2 BIT,
    boReservedField3 BIT,
    lReservedField1 LONG,
    sReservedField1 TEXT(255),
    sReservedField2 TEXT(255)
);
-- g_s_HotKeySymbol holds the hot key list index plus 8, so 'F8' selects F9, the first item.
INSERT INTO Options (g_bo_DeleteCookies_At_The_End, g_bo_DeleteHistory_At_The_End, g_bo_DeleteTempFiles_At_The_End, g_bo_DisplayCleaningSummaryAtTheEnd, g_bo_Enable_Ads_Suppressor_From_Beginning, g_bo_Enable_DNT, g_bo_ParentalControlEnabled, g_bo_ReferencesQueryString, g_s_TabsOverloadStrategy, boDisplayTextDescriptionsUnderButtons, g_boToolTip_FontName, g_boToolTip_FontSize, g_s_HotKeySymbol, boReservedField1, boReservedField2, boReservedField3, sReservedField2)
    VALUES (False, False, False, False, False, False, False, 'Google', 'Shrink', True, 'Courier', 12, 'F8', False, False, False, 'Classic');
CREATE TABLE ReferencesSource (
    QueryID COUNTER PRIMARY KEY,
    [Name] TEXT(50),
    Query TEXT(255)
);
INSERT INTO ReferencesSource ([Name], Query) VALUES ('Google', 'http://www.google.com/search?q=');
INSERT INTO ReferencesSource ([Name], Query) VALUES ('Bing', 'http://www.bing.com/search?q=');
INSERT INTO ReferencesSource ([Name], Query) VALUES ('Wikipedia', 'http://en.wikipedia.org/wiki/');
INSERT INTO ReferencesSource ([Name], Query) VALUES ('Amazon', 'http://www.amazon.com/s/?url=search-alias%3Daps&field-keywords=');
INSERT INTO ReferencesSource ([Name], Query) VALUES ('eBay', 'http://www.ebay.com/sch/i.html?_nkw=');
INSERT INTO ReferencesSource ([Name], Query) VALUES ('YouTube', 'http://www.youtube.com/results?search_query=');
