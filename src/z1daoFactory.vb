''' <summary>
''' Creates the database objects that z0repTool works with.
''' </summary>
Class z1daoFactory
    Public Shared Function getDao() As z0database
        Return New z0database
    End Function
    ''' <summary>
    ''' An empty record set for dbselect to fill.
    ''' </summary>
    Public Shared Function getDbResultset() As z0oleDbRecordSet
        Return New z0oleDbRecordSet
    End Function
End Class
