' Holds one user-defined field and inserts it through a data access object supplied by the caller.
' The new record's ID comes back from the procedure and is stored on the object.
Imports CDD801A.DataAccessLayer
Namespace Data
    Public Class UserDefinedField
        Property UserDefinedFieldId As Integer
        Property UserDefinedExTId As Integer
        Property Description As String
        Property DataClass As String
        Property SortOrder As Integer
        Property ToolTip As String
        Property Active As Boolean

        Sub Insert(ByVal objDal As SqlDataAccessLayer)
            Try
                ' SortOrder is not passed as a parameter.
                objDal.Query = "G_UserDefinedField_InsertCalcSortOrder"
                objDal.AddParameter("@UserDefinedExTId", UserDefinedExTId)
                objDal.AddParameter("@Description", Description)
                objDal.AddParameter("@DataClass", DataClass)
                objDal.AddParameter("@ToolTip", ToolTip)
                objDal.AddParameter("@Active", Active)
                ' The procedure's scalar result is read as an integer and becomes this field's
                ' UserDefinedFieldId.
                UserDefinedFieldId = objDal.ExecuteScalarInt()
            Catch ex As Exception
                Throw
            End Try
        End Sub
    End Class
End Namespace
