Imports System
Imports System.Math
Imports IxbeVex.MApp
Imports IxbeVex.MDatasets
Imports IxbeVex.MControls
Imports IxbeVex.MDb
Imports IxbeVex.MFields
Imports IxbeVex.MFiles
Imports IxbeVex.MForms
Imports IxbeVex.MNumbers
Imports IxbeVex.MStrings

''' <summary>
''' Holds the lookup of localized interface strings.
''' </summary>
Module MLocalization

    ''' <summary>
    ''' Returns sRussianString as given, whatever the other arguments are; the ByRef flags keep the
    ''' caller's values, and an omitted Russian string gives an empty result.
    ''' </summary>
    Public Function ReadLocalString( _
        Optional ByVal sKey As String = "", _
        Optional ByVal sEnglishString As String = "", _
        Optional ByVal sRussianString As String = "", _
        Optional ByVal oControl As Object = Nothing, _
        Optional ByVal bWriteIfAbsent As Boolean = True, _
        Optional ByVal bReturnEngIfNotRus As Boolean = False, _
        Optional ByRef bWasInserted_out As Boolean = False, _
        Optional ByRef bWasFound_out As Boolean = False, _
        Optional ByVal bRussianToTranslitIfEmpty As Boolean = False _
        ) As String

        On Error Resume Next

        Return sRussianString

    End Function

End Module
