Namespace Global.CSeCommons

    Public Class CDevice

        ''' <summary>
        ''' Codice di errore del contatore e data e ora in cui è stato letto.
        ''' </summary>
        Public Structure t_FAILURE
            Public ErrorCode As Byte
            Public stTime As SEUTILS.t_TIMESTAMP
        End Structure

    End Class

End Namespace
