''' <summary>
''' Gives names to integer IDs passed to Helper.LoadResourceString, as searchpane does with
''' IDS_WEB_CHECK_SEARCH_WITHIN_THIS_FOLDER. Each name must keep the exact number of the string it
''' fetches.
''' </summary>
Module ResourceIDs

    ''' <summary>
    ''' The values are neither in numeric order nor contiguous. Each is an independent lookup key,
    ''' so a new constant needs the ID of the resource it refers to rather than the next number in
    ''' sequence.
    ''' </summary>
    Public Const IDS_WEB_BTNTITLE_OK As Integer = 26154
    Public Const IDS_WEB_BTNTITLE_CANCEL As Integer = 26134
    Public Const IDS_WEB_BTNTITLE_REMOVE As Integer = 27036
    Public Const IDS_WEB_BTNTITLE_SKIP As Integer = 26121
    Public Const IDS_WEB_BTNTITLE_UPLOAD As Integer = 26122
    Public Const IDS_WEB_NO_UPLOADED_FILES As Integer = 26243
    ''' <summary>
    ''' The IDs 26378 to 26399 are mostly consecutive but listed out of order; 26388 appears further
    ''' down.
    ''' </summary>
    Public Const IDS_WEB_BTNTITLE_CHECKIN_IMMEDIATELY As Integer = 26378
    Public Const IDS_WEB_BTNTITLE_NEW_DOCUMENT As Integer = 26147
    Public Const IDS_WEB_MSG_NEW_DOCUMENT_UPLOAD_INTRO As Integer = 26379
    Public Const IDS_WEB_MSG_FILE_ALREADY_EXISTS As Integer = 26380
    Public Const IDS_WEB_TITLE_SOURCE_FILES As Integer = 26381
    Public Const IDS_WEB_DLGTITLE_CHECKIN As Integer = 26382
    Public Const IDS_WEB_BTNTITLE_CHECK_IN As Integer = 26383
    Public Const IDS_WEB_REPLACE_FILE_X_HELP_TEXT As Integer = 26384
    Public Const IDS_WEB_BTNTITLE_REPLACE As Integer = 26385
    Public Const IDS_WEB_PROMPT_FILE_NAME As Integer = 26386
    Public Const IDS_WEB_MENU_RENAME_FILE As Integer = 26387
    Public Const IDS_WEB_MENU_MODIFY_FILES As Integer = 26389
    Public Const IDS_WEB_DLGTITLE_MODIFY_FILES As Integer = 26390
    Public Const IDS_WEB_MSG_SELECT_FILES_FOR_OBJECT As Integer = 26391
    Public Const IDS_WEB_ADD_FILE_HELP_TEXT As Integer = 26392
    Public Const IDS_WEB_LAST_MODIFIED As Integer = 26393
    Public Const IDS_WEB_FILE_SIZE As Integer = 26394
    Public Const IDS_WEB_BTNTITLE_ADD_FILE As Integer = 26395
    Public Const IDS_WEB_LISITEM_CUSTOM As Integer = 26171
    Public Const IDS_WEB_VALUE_LIST_ITEM_HIDDEN As Integer = 26991
    Public Const IDS_DELETED As Integer = 27049
    Public Const IDS_WEB_MSG_CHANGING_PASSWORD_NOT_ALLOWED As Integer = 26388
    Public Const IDS_WEB_MENU_SHOW_SUBOBJECTS As Integer = 26397
    Public Const IDS_WEB_OBJECT_SUBOBJECTS As Integer = 26398
    Public Const IDS_WEB_CHECK_SEARCH_WITHIN_THIS_FOLDER As Integer = 26399
    Public Const IDS_WEB_OPEN_WHEN_CHECKED_OUT_WARNING As Integer = 27070
    ''' <summary>
    ''' The IDS_E_ constants sit in a separate 20000 range from the IDS_WEB_ ones.
    ''' </summary>
    Public Const IDS_E_MFILES_AUTHENTICATION_FAILED As Integer = 20026
    Public Const IDS_E_MFILES_UNKNOWN_VAULT As Integer = 20032
    Public Const IDS_E_MFILES_YOU_ARE_USING_MFILES_EXPRESS As Integer = 20279
    Public Const IDS_E_MFILES_THIS_EDITION_DOES_NOT_SUPPORT_WEB_ACCESS As Integer = 20284


End Module
