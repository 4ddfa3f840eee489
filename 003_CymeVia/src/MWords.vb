''' <summary>
''' Keeps program-wide word strings: fixed English keys set when declared and reset by FillWords,
''' plus command and message words that stay Nothing until FillWords loads them through
''' MLocalization.ReadLocalString. FillWords must run before g_sCommandWord or g_sMessageWord are
''' read.
''' </summary>
Module MWords

    Public g_sCommandWord As String

    Public g_sMessageWord As String

    Public g_sEnglishWord = "English"

    Public g_sDefaultFont = "Microsoft Sans Serif"

    Public g_sDbVersionWord = "DbVersion"

    Public g_sPictureFileWord = "PictureFile"

    Public g_sForeColorWord = "ForeColor"

    Public g_sAscendingWord = "Ascending"

    Public g_sDescendingWord = "Descending"

    Public g_sFromTableWord = "FromTable"

    Public g_sSQLWord = "SQL"

    Public g_sDraravexWord = "Draravex"


    Public Sub FillWords()

        ' If ReadLocalString raises an error, its assignment is skipped and that word keeps its
        ' previous value, Nothing on the first call.
        On Error Resume Next

        ' These assignments restore the declared values in case other code changed them.
        g_sEnglishWord = "English"
        g_sDefaultFont = "Microsoft Sans Serif"
        g_sDbVersionWord = "DbVersion"
        g_sPictureFileWord = "PictureFile"
        g_sForeColorWord = "ForeColor"
        g_sAscendingWord = "Ascending"
        g_sDescendingWord = "Descending"
        g_sFromTableWord = "FromTable"
        g_sSQLWord = "SQL"
        g_sDraravexWord = "Draravex"

        g_sCommandWord = MLocalization.ReadLocalString("", "Command", "Команда", Nothing, True, False, False, False, False)
        g_sMessageWord = MLocalization.ReadLocalString("", "Message", "Сообщение", Nothing, True, False, False, False, False)


    End Sub

End Module
