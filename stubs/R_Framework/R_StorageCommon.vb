' Stand-in for the maker's framework, namespace R_StorageCommon (the real assembly is not available).
' Parameter and result classes of 002's R_StorageUtility (file storage in the database). Results are
' filled by R_Db.SqlExecObjectQuery by column name, so their property names are the column aliases
' R_StorageUtility selects (StorageId, FileName, FileExtension, Url, Data, CCOMPANY_ID ...).

Namespace R_StorageCommon

    Public Enum R_EStorageType
        Database = 0
        Cloud = 1
    End Enum

    Public Enum R_EProviderForCloudStorage
        AzureDrive = 0
        GoogleDrive = 1
    End Enum

    ''' <summary>Business key of a stored file: company, data type and up to ten keys.</summary>
    Public Class R_BusinessKeyParameter
        Public Property CCOMPANY_ID As String
        Public Property CDATA_TYPE As String
        Public Property CKEY01 As String
        Public Property CKEY02 As String
        Public Property CKEY03 As String
        Public Property CKEY04 As String
        Public Property CKEY05 As String
        Public Property CKEY06 As String
        Public Property CKEY07 As String
        Public Property CKEY08 As String
        Public Property CKEY09 As String
        Public Property CKEY10 As String
    End Class

    ''' <summary>AddFile's parameter. Its BusinessKeyParameter exists from the start (callers fill it With ...).</summary>
    Public Class R_AddParameter
        Public Property StorageType As R_EStorageType
        Public Property ProviderCloudStorage As R_EProviderForCloudStorage
        Public Property BusinessKeyParameter As R_BusinessKeyParameter
        Public Property FileName As String
        Public Property FileExtension As String
        Public Property UploadData As Byte()
        Public Property UserId As String

        Public Sub New()
            BusinessKeyParameter = New R_BusinessKeyParameter()
        End Sub
    End Class

    ''' <summary>Optional new name and extension of an updated file.</summary>
    Public Class R_OptionalSaveAs
        Public Property FileName As String
        Public Property FileExtension As String
    End Class

    Public Class R_UpdateParameter
        Public Property StorageId As String
        Public Property UserId As String
        Public Property OptionalSaveAs As R_OptionalSaveAs
        Public Property UploadData As Byte()
    End Class

    Public Class R_DeleteParameter
        Public Property StorageId As String
        Public Property UserId As String
    End Class

    Public Class R_ReadParameter
        Public Property StorageId As String
    End Class

    ''' <summary>Result of AddFile / UpdateFile (column alias StorageId).</summary>
    Public Class R_SaveResult
        Public Property StorageId As String
    End Class

    ''' <summary>Result of ReadFile (column aliases FileName, FileExtension, Url, Data).</summary>
    Public Class R_ReadResult
        Public Property StorageId As String
        Public Property FileName As String
        Public Property FileExtension As String
        Public Property Url As String
        Public Property Data As Byte()
    End Class

    ''' <summary>One row of GetStoragesByBusinessKey.</summary>
    Public Class R_StorageResult
        Inherits R_BusinessKeyParameter
        Public Property StorageId As String
        Public Property FileName As String
        Public Property FileExtension As String
    End Class

End Namespace
