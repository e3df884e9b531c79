Imports System.Configuration
Imports CDD801A.Data
Imports CDD801A.DataAccessLayer

''' <summary>
''' The start: connects, prepares the settings, checks the CDD user-defined fields, then opens the
''' 70% State Median Income screen.
''' </summary>
Module Program

    Sub Main()
        Application.EnableVisualStyles()
        Try
            DatabaseHelper.DatabaseConnection = ConfigurationManager.ConnectionStrings("CDD801A").ConnectionString
            SharedObjects.InitializeCCDProviderFields()
            Dim cddFields As Integer = CddFieldCount()
            SharedObjects.ValidateUDFExistance()
            ' Once it has created fields, ValidateUDFExistance ends the program through
            ' Application.Exit, which under Mono does not stop a later Application.Run.
            If CddFieldCount() > cddFields Then Return

            ' Stores the default entries that GetExtrasDataRecords added, then loads the stored rows.
            SharedObjects.ExtraDataDictionary = ExtraDataCollections.GetExtrasDataRecords()
            ExtraDataCollections.StoreExtrasDataRecords(SharedObjects.ExtraDataDictionary)
            SharedObjects.ExtraDataDictionary = ExtraDataCollections.GetExtrasDataRecords()
        Catch ex As Exception
            MessageBox.Show(String.Format("Unable to start CDD-801A.  Error message: {0}", ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Application.Run(New FrmStateMedianIncome())
    End Sub

    ''' <summary>
    ''' How many CDD- fields the child and account types hold.
    ''' </summary>
    Private Function CddFieldCount() As Integer
        Dim fields As New List(Of String)
        MiscCollections.LoadChildAndAccountUDFTID()
        MiscCollections.Load801UDFByTypeID(SharedObjects.ChildUDFTid, fields)
        MiscCollections.Load801UDFByTypeID(SharedObjects.AccountUDFTid, fields)
        Return fields.Count
    End Function

End Module
