''' <summary>Field names the configuration refuses (upper case): the geodatabase's own fields and SQL words.</summary>
Public Class Restrictions
    Public Shared ReadOnly FieldNames As String() = {"OBJECTID", "FID", "OID", "SHAPE", "SHAPE_LENGTH", "SHAPE_AREA", "GLOBALID",
                                                      "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "NULL", "ORDER", "GROUP", "BY", "TABLE", "DATE", "ADD", "ALTER", "DELETE", "INSERT", "UPDATE", "CREATE", "DROP", "INDEX", "IS", "IN", "LIKE", "BETWEEN"}
End Class
