' Part of the Word and Excel stand-ins (stubs/Word.vb, stubs/Excel.vb): what a document and a
' workbook share, an Office Open XML package in memory that SaveAs writes to a file.
Public MustInherit Class OfficeFile

    Public Property FullName As String
    Friend ReadOnly m_oPackage As DocumentFormat.OpenXml.Packaging.OpenXmlPackage

    Protected Sub New(ByVal oPackage As DocumentFormat.OpenXml.Packaging.OpenXmlPackage, ByVal sFullName As String)
        m_oPackage = oPackage : FullName = sFullName
    End Sub

    Public Sub SaveAs(ByVal FileName As String, Optional ByVal FileFormat As Object = Nothing)
        m_oPackage.Save()
        Using oFile As IO.FileStream = IO.File.Create(FileName)
            m_oPackage.Clone(oFile).Dispose()
        End Using
        FullName = FileName
    End Sub

    Public Sub Save()
        SaveAs(FullName)
    End Sub

    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
        If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) AndAlso FullName > "" Then Save()
        m_oPackage.Dispose()
        Forget()
    End Sub

    ''' <summary>Takes the closed file out of its application's list.</summary>
    Protected MustOverride Sub Forget()

End Class
