Public Module MConstants

    ''' <summary>Carriage return: the line break of the messages built in MStrings.</summary>
    Public Const CR As String = vbCr

End Module
