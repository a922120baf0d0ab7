Namespace Global.SEUTILS

    ''' <summary>
    ''' Data e ora di un evento del contatore. Year conta dal 2000.
    ''' </summary>
    Public Structure t_TIMESTAMP
        Public Year As Byte
        Public Month As Byte
        Public Day As Byte
        Public Hour As Byte
        Public Minute As Byte
        Public Second As Byte
    End Structure

End Namespace
