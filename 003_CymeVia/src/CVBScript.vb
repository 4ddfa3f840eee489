' Empties the script's variable table, full text and line array, both when the object is set up
' and when it is finalized.
Imports IxbeVex

Partial Public Class CVBScript

    Private m_dicVarsTable As Dictionary(Of String, String)
    Private m_sAllText As String
    Private m_a_sAllLines() As String

    Private Sub Class_New()
        On Error Resume Next

        m_sAllText = ""
        ' The table is only cleared if it already exists; nothing here creates it.
        If Not (m_dicVarsTable Is Nothing) Then m_dicVarsTable.Clear()
    End Sub

    Private Sub Class_Finalize()
        On Error Resume Next
        Dim i As Integer
        Dim j As Integer
        Dim sDim As String

        If Not (m_dicVarsTable Is Nothing) Then
            j = m_dicVarsTable.Count
            ' Entries are reached by index keys, so three entries visit "0", "1" and "2", and On
            ' Error Resume Next passes over failing lookups.
            For i = 0 To j - 1
                sDim = ""
                sDim = TypeName(m_dicVarsTable(CStr(i)))
                If MStrings.LikesAny(sDim, False, New String() {"Recordset", "*Connection"}) Then
                End If
                m_dicVarsTable(CStr(i)) = Nothing
            Next i
        End If
        m_a_sAllLines = Nothing
        m_sAllText = ""
    End Sub

End Class
