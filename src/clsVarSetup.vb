Namespace Global.cspVarSetup

    Public Class clsVarSetup

        ''' <summary>
        ''' A user and the permission flags handed to the info modules.
        ''' </summary>
        Public Structure userRecord
            Public ID As String
            Public aInsert As String
            Public aDelete As String
            Public aSelect As String
            Public aUpdate As String
            Public All As String
        End Structure

    End Class

End Namespace
