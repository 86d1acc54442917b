Imports System.Net
Imports System.Data.Common

''' <summary>
''' All members are Shared and keep no state between calls; only _SetSSL changes settings that
''' outlive a call, because ServicePointManager is process-wide.
''' </summary>
Public Class R_StorageUtility
    ''' <summary>
    ''' Returns id, name, extension and keys of every live row for a company, narrowed by the data
    ''' type and keys given; on any failure the collected errors are thrown instead of returning.
    ''' </summary>
    Public Shared Function GetStoragesByBusinessKey(poBusinessParameter As R_StorageCommon.R_BusinessKeyParameter, pcConnectionName As String) As List(Of R_StorageCommon.R_StorageResult)
        Dim lcQuery As String
        Dim loEx As New R_Common.R_Exception()
        Dim loDb As New R_BackEnd.R_Db()
        Dim loResult As New List(Of R_StorageCommon.R_StorageResult)

        Try
            ' Checks stop at the first failure: Exit Try skips to Finally, the error is thrown at
            ' the end, and the empty list is never returned.
            If String.IsNullOrWhiteSpace(pcConnectionName) Then
                loEx.Add("Err00", "Connection Name empty")
                Exit Try
            End If
            If String.IsNullOrWhiteSpace(poBusinessParameter.CCOMPANY_ID) Then
                loEx.Add("Err01", "Company Id empty")
                Exit Try
            End If
            ' Filters are appended in fixed order, data type first and then CKEY01 to CKEY10; the
            ' first blank value leaves this inner block, so no later filter is added even if its
            ' value is set.
            Try
                ' Aliases let SqlExecObjectQuery fill the StorageId, FileName and FileExtension
                ' properties of R_StorageResult; the remaining columns keep their own names.
                lcQuery = "Select StorageId=CSTORAGE_ID, FileName=CFILE_NAME, FileExtension=CFILE_EXTENSION "
                lcQuery += " ,CCOMPANY_ID "
                lcQuery += " ,CDATA_TYPE "
                lcQuery += " ,CKEY01 "
                lcQuery += " ,CKEY02 "
                lcQuery += " ,CKEY03 "
                lcQuery += " ,CKEY04 "
                lcQuery += " ,CKEY05 "
                lcQuery += " ,CKEY06 "
                lcQuery += " ,CKEY07 "
                lcQuery += " ,CKEY08 "
                lcQuery += " ,CKEY09 "
                lcQuery += " ,CKEY10 "
                lcQuery += " FROM STORAGE_DATA_TABLE (nolock) "
                ' The {0} marker stays in the text; the trimmed company id is handed to
                ' SqlExecObjectQuery as its trailing argument rather than formatted in here.
                lcQuery += " WHERE CCOMPANY_ID={0} "
                lcQuery += " AND LDELETE_FLAG=0 "
                ' Example: CDATA_TYPE "INV", CKEY01 "A", CKEY02 blank, CKEY03 "X" gives filters on
                ' CDATA_TYPE and CKEY01 only, and CKEY03 is ignored; a blank CDATA_TYPE leaves
                ' only the company and delete-flag filters.
                If Not String.IsNullOrWhiteSpace(poBusinessParameter.CDATA_TYPE) Then
                    ' Values are trimmed and each single quote is doubled, so O'Neil becomes
                    ' 'O''Neil' inside the literal.
                    lcQuery += String.Format(" AND CDATA_TYPE='{0}' ", poBusinessParameter.CDATA_TYPE.Trim().Replace("'", "''"))
                Else : Exit Try
                End If
                If Not String.IsNullOrWhiteSpace(poBusinessParameter.CKEY01) Then
                    lcQuery += String.Format(" AND CKEY01='{0}' ", poBusinessParameter.CKEY01.Trim().Replace("'", "''"))
                Else : Exit Try
                End If
                If Not String.IsNullOrWhiteSpace(poBusinessParameter.CKEY02) Then
                    lcQuery += String.Format(" AND CKEY02='{0}' ", poBusinessParameter.CKEY02.Trim().Replace("'", "''"))
                Else : Exit Try
                End If
                If Not String.IsNullOrWhiteSpace(poBusinessParameter.CKEY03) Then
                    lcQuery += String.Format(" AND CKEY03='{0}' ", poBusinessParameter.CKEY03.Trim().Replace("'", "''"))
                Else : Exit Try
                End If
                If Not String.IsNullOrWhiteSpace(poBusinessParameter.CKEY04) Then
                    lcQuery += String.Format(" AND CKEY04='{0}' ", poBusinessParameter.CKEY04.Trim().Replace("'", "''"))
                Else : Exit Try
                End If
                If Not String.IsNullOrWhiteSpace(poBusinessParameter.CKEY05) Then
                    lcQuery += String.Format(" AND CKEY05='{0}' ", poBusinessParameter.CKEY05.Trim().Replace("'", "''"))
                Else : Exit Try
                End If
                If Not String.IsNullOrWhiteSpace(poBusinessParameter.CKEY06) Then
                    lcQuery += String.Format(" AND CKEY06='{0}' ", poBusinessParameter.CKEY06.Trim().Replace("'", "''"))
                Else : Exit Try
                End If
                If Not String.IsNullOrWhiteSpace(poBusinessParameter.CKEY07) Then
                    lcQuery += String.Format(" AND CKEY07='{0}' ", poBusinessParameter.CKEY07.Trim().Replace("'", "''"))
                Else : Exit Try
                End If
                If Not String.IsNullOrWhiteSpace(poBusinessParameter.CKEY08) Then
                    lcQuery += String.Format(" AND CKEY08='{0}' ", poBusinessParameter.CKEY08.Trim().Replace("'", "''"))
                Else : Exit Try
                End If
                If Not String.IsNullOrWhiteSpace(poBusinessParameter.CKEY09) Then
                    lcQuery += String.Format(" AND CKEY09='{0}' ", poBusinessParameter.CKEY09.Trim().Replace("'", "''"))
                Else : Exit Try
                End If
                If Not String.IsNullOrWhiteSpace(poBusinessParameter.CKEY10) Then
                    lcQuery += String.Format(" AND CKEY10='{0}' ", poBusinessParameter.CKEY10.Trim().Replace("'", "''"))
                Else : Exit Try
                End If

            Catch ex As Exception
            End Try
            ' Runs whatever text the block above produced, so a query cut short by a blank key
            ' still executes with the filters gathered so far.
            loResult = loDb.SqlExecObjectQuery(Of R_StorageCommon.R_StorageResult)(lcQuery, loDb.GetConnection(pcConnectionName), True, poBusinessParameter.CCOMPANY_ID.Trim()).ToList()
        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loDb IsNot Nothing Then
                loDb = Nothing
            End If
        End Try
        ' Raises the errors collected above, if any; only a clean run reaches the Return.
        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function
    ''' <summary>
    ''' Inserts one new row holding the uploaded bytes and returns the storage id generated for it;
    ''' the caller keeps that id for UpdateFile, DeleteFile and ReadFile.
    ''' </summary>
    Public Shared Function AddFile(poAddParameter As R_StorageCommon.R_AddParameter, pcConnectionName As String) As R_StorageCommon.R_SaveResult
        Dim loEx As New R_Common.R_Exception()
        Dim loDb As New R_BackEnd.R_Db()
        Dim loConn As Common.DbConnection
        Dim loCmd As Common.DbCommand
        Dim loParam As Common.DbParameter
        Dim loConnAttr As R_BackEnd.R_ConnectionAttribute
        Dim lcQuery As String
        Dim lcStorageProviderId As String
        Dim lcStorageType As String
        Dim lcStorageId As String
        Dim loResult As New R_StorageCommon.R_SaveResult

        Try
            loResult.StorageId = ""

            ' Format "N" gives 32 hex digits with no hyphens, and this value becomes CSTORAGE_ID.
            lcStorageId = System.Guid.NewGuid.ToString("N").Trim()

            ' Database maps to type "0" with an empty provider, and Cloud to type "1" with
            ' provider "google" or "azure"; an unmatched enum leaves the variable Nothing, which
            ' String.Format writes as an empty string.
            Select Case poAddParameter.StorageType
                Case R_StorageCommon.R_EStorageType.Database
                    lcStorageType = "0"
                    lcStorageProviderId = ""
                Case R_StorageCommon.R_EStorageType.Cloud
                    lcStorageType = "1"
                    Select Case poAddParameter.ProviderCloudStorage
                        Case R_StorageCommon.R_EProviderForCloudStorage.GoogleDrive
                            lcStorageProviderId = "google"
                        Case R_StorageCommon.R_EProviderForCloudStorage.AzureDrive
                            lcStorageProviderId = "azure"
                    End Select
            End Select

            ' Validation order is connection, company, data type, CKEY01, file name, extension,
            ' upload data, user; only the first failure is reported. CKEY02 to CKEY10 are
            ' optional.
            If String.IsNullOrWhiteSpace(pcConnectionName) Then
                loEx.Add("Err00", "Connection Name empty")
                Exit Try
            End If
            With poAddParameter
                If String.IsNullOrWhiteSpace(.BusinessKeyParameter.CCOMPANY_ID) Then
                    loEx.Add("Err01", "Company Id empty")
                    Exit Try
                End If
                If String.IsNullOrWhiteSpace(.BusinessKeyParameter.CDATA_TYPE) Then
                    loEx.Add("Err02", "Data Type empty")
                    Exit Try
                End If
                If String.IsNullOrWhiteSpace(.BusinessKeyParameter.CKEY01) Then
                    loEx.Add("Err03", "Key01 empty")
                    Exit Try
                End If
                If String.IsNullOrWhiteSpace(.FileName) Then
                    loEx.Add("Err04", "File Name empty")
                    Exit Try
                End If
                If String.IsNullOrWhiteSpace(.FileExtension) Then
                    loEx.Add("Err05", "File Extension empty")
                    Exit Try
                End If
                If .UploadData Is Nothing Then
                    loEx.Add("Err06", "Upload Data empty")
                    Exit Try
                End If
                ' A zero-length upload is rejected with the same Err06 as a missing one.
                If Not (.UploadData.Count > 0) Then
                    loEx.Add("Err06", "Upload Data empty")
                    Exit Try
                End If
                If String.IsNullOrWhiteSpace(.UserId) Then
                    loEx.Add("Err07", "User Id empty")
                    Exit Try
                End If
            End With

            ' The connection attribute supplies the provider, so the command and parameter objects
            ' match the connection's database type.
            loConnAttr = loDb.GetConnectionAttribute(pcConnectionName)
            loConn = loDb.GetConnection(pcConnectionName)

            loCmd = loDb.GetCommand(loConnAttr.Provider, 0)
            loParam = loDb.GetParameter(loConnAttr.Provider)

            ' The file content travels as the binary parameter @Data, so the bytes are never
            ' formatted into the SQL text.
            With loParam
                .DbType = DbType.Binary
                .Direction = ParameterDirection.Input
                .ParameterName = "@Data"
                .Value = poAddParameter.UploadData
            End With

            ' The column list and the VALUES list below are built in the same order; a change to
            ' one must be made to the other, or values land in the wrong columns.
            lcQuery = "INSERT STORAGE_DATA_TABLE( "
            lcQuery += " CSTORAGE_ID "
            lcQuery += " ,CCOMPANY_ID "
            lcQuery += " ,CDATA_TYPE "
            lcQuery += " ,CSTORAGE_PROVIDER_ID "
            lcQuery += " ,CSTORAGE_TYPE "
            lcQuery += " ,CFILE_NAME "
            lcQuery += " ,CFILE_EXTENSION "
            lcQuery += " ,ODATA "
            lcQuery += " ,CKEY01 "
            lcQuery += " ,CUPDATE_BY "
            lcQuery += " ,CCREATE_BY "
            ' An optional key is added only when non-blank, and the same test is repeated in the
            ' VALUES part to keep both lists aligned. Example: with CKEY02 and CKEY04 set, both
            ' lists end with those two in that order.
            If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY02) Then
                lcQuery += " ,CKEY02 "
            End If
            If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY03) Then
                lcQuery += " ,CKEY03 "
            End If
            If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY04) Then
                lcQuery += " ,CKEY04 "
            End If
            If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY05) Then
                lcQuery += " ,CKEY05 "
            End If
            If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY06) Then
                lcQuery += " ,CKEY06 "
            End If
            If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY07) Then
                lcQuery += " ,CKEY07 "
            End If
            If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY08) Then
                lcQuery += " ,CKEY08 "
            End If
            If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY09) Then
                lcQuery += " ,CKEY09 "
            End If
            If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY10) Then
                lcQuery += " ,CKEY10 "
            End If

            lcQuery += ") "
            lcQuery += "VALUES( "

            With poAddParameter
                ' The order here mirrors the column list: id, company, data type, provider, type,
                ' name, extension, data, CKEY01, update user, create user, then the optional keys.
                lcQuery += String.Format(" '{0}' ", lcStorageId)
                lcQuery += String.Format(" ,'{0}' ", .BusinessKeyParameter.CCOMPANY_ID.Trim().Replace("'", "''"))
                lcQuery += String.Format(" ,'{0}' ", .BusinessKeyParameter.CDATA_TYPE.Trim().Replace("'", "''"))
                lcQuery += String.Format(" ,'{0}' ", lcStorageProviderId)
                lcQuery += String.Format(" ,'{0}' ", lcStorageType)
                lcQuery += String.Format(" ,'{0}' ", .FileName.Trim().Replace("'", "''"))
                lcQuery += String.Format(" ,'{0}' ", .FileExtension.Trim().Replace("'", "''"))
                lcQuery += " ,@Data"
                lcQuery += String.Format(" ,'{0}' ", .BusinessKeyParameter.CKEY01.Trim().Replace("'", "''"))
                ' The same user id fills both CUPDATE_BY and CCREATE_BY, matching the two columns
                ' listed in that order.
                lcQuery += String.Format(" ,'{0}' ", .UserId.Trim().Replace("'", "''"))
                lcQuery += String.Format(" ,'{0}' ", .UserId.Trim().Replace("'", "''"))
                If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY02) Then
                    lcQuery += String.Format(" ,'{0}' ", .BusinessKeyParameter.CKEY02.Trim().Replace("'", "''"))
                End If
                If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY03) Then
                    lcQuery += String.Format(" ,'{0}' ", .BusinessKeyParameter.CKEY03.Trim().Replace("'", "''"))
                End If
                If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY04) Then
                    lcQuery += String.Format(" ,'{0}' ", .BusinessKeyParameter.CKEY04.Trim().Replace("'", "''"))
                End If
                If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY05) Then
                    lcQuery += String.Format(" ,'{0}' ", .BusinessKeyParameter.CKEY05.Trim().Replace("'", "''"))
                End If
                If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY06) Then
                    lcQuery += String.Format(" ,'{0}' ", .BusinessKeyParameter.CKEY06.Trim().Replace("'", "''"))
                End If
                If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY07) Then
                    lcQuery += String.Format(" ,'{0}' ", .BusinessKeyParameter.CKEY07.Trim().Replace("'", "''"))
                End If
                If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY08) Then
                    lcQuery += String.Format(" ,'{0}' ", .BusinessKeyParameter.CKEY08.Trim().Replace("'", "''"))
                End If
                If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY09) Then
                    lcQuery += String.Format(" ,'{0}' ", .BusinessKeyParameter.CKEY09.Trim().Replace("'", "''"))
                End If
                If Not String.IsNullOrWhiteSpace(poAddParameter.BusinessKeyParameter.CKEY10) Then
                    lcQuery += String.Format(" ,'{0}' ", .BusinessKeyParameter.CKEY10.Trim().Replace("'", "''"))
                End If

                lcQuery += ") "

            End With

            With loCmd
                .CommandText = lcQuery
                .CommandType = CommandType.Text
                .Parameters.Add(loParam)
            End With

            ' The third argument False is the same value UpdateFile passes for this call; the
            ' connection itself is closed in Finally.
            loDb.SqlExecNonQuery(loConn, loCmd, False)

            ' The id is set only after the insert returns, so any earlier failure leaves it empty.
            loResult.StorageId = lcStorageId.Trim()

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            ' Locals declared without a value start as Nothing, so these checks also cover an
            ' early Exit Try before the command or connection was created.
            If loParam IsNot Nothing Then
                loParam = Nothing
            End If
            If loCmd IsNot Nothing Then
                loCmd.Parameters.Clear()
                loCmd.Dispose()
                loCmd = Nothing
            End If
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
            If loDb IsNot Nothing Then
                loDb = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function
    ''' <summary>
    ''' Replaces the stored bytes of an existing live row, optionally renaming it, and returns the
    ''' same storage id on success.
    ''' </summary>
    Public Shared Function UpdateFile(poUpdateParameter As R_StorageCommon.R_UpdateParameter, pcConnectionName As String) As R_StorageCommon.R_SaveResult
        Dim loEx As New R_Common.R_Exception()
        Dim loDb As New R_BackEnd.R_Db()
        Dim loConn As Common.DbConnection
        Dim loCmd As Common.DbCommand
        Dim loParam As Common.DbParameter
        Dim loConnAttr As R_BackEnd.R_ConnectionAttribute
        Dim lcQuery As String
        Dim lcStorageId As String
        Dim loResult As New R_StorageCommon.R_SaveResult

        Try
            loResult.StorageId = ""

            lcStorageId = poUpdateParameter.StorageId

            If String.IsNullOrWhiteSpace(pcConnectionName) Then
                loEx.Add("Err00", "Connection Name empty")
                Exit Try
            End If
            With poUpdateParameter
                If String.IsNullOrWhiteSpace(.UserId) Then
                    loEx.Add("Err07", "User Id empty")
                    Exit Try
                End If
                If String.IsNullOrWhiteSpace(lcStorageId) Then
                    loEx.Add("Err08", "Storage Id empty")
                    Exit Try
                End If
                ' Renaming is optional, but once OptionalSaveAs is given both its file name and
                ' extension must be non-blank.
                If .OptionalSaveAs IsNot Nothing Then
                    With .OptionalSaveAs
                        If String.IsNullOrWhiteSpace(.FileName) Then
                            loEx.Add("Err04", "File Name empty")
                            Exit Try
                        End If
                        If String.IsNullOrWhiteSpace(.FileExtension) Then
                            loEx.Add("Err05", "File Extension empty")
                            Exit Try
                        End If
                    End With
                End If
                If .UploadData Is Nothing Then
                    loEx.Add("Err06", "Upload Data empty")
                    Exit Try
                End If
                If Not (.UploadData.Count > 0) Then
                    loEx.Add("Err06", "Upload Data empty")
                    Exit Try
                End If
            End With

            loConnAttr = loDb.GetConnectionAttribute(pcConnectionName)
            loConn = loDb.GetConnection(pcConnectionName)

            ' Confirms the id exists and is not deleted before anything is written; the trimmed id
            ' fills {0} through the trailing argument.
            lcQuery = "Select StorageId=CSTORAGE_ID from STORAGE_DATA_TABLE where CSTORAGE_ID={0} and LDELETE_FLAG=0"
            loResult = loDb.SqlExecObjectQuery(Of R_StorageCommon.R_SaveResult)(lcQuery, loConn, False, lcStorageId.Trim()).FirstOrDefault()
            ' No match is reported as Err08 "Storage Id not found", and a fresh result object
            ' replaces the Nothing returned by FirstOrDefault.
            If loResult Is Nothing Then
                loResult = New R_StorageCommon.R_SaveResult()
                loResult.StorageId = ""
                loEx.Add("Err08", "Storage Id not found")
                Exit Try
            End If

            ' The lookup filled StorageId with the found id; it is cleared so that it is set again
            ' only after the update succeeds.
            loResult.StorageId = ""

            loCmd = loDb.GetCommand(loConnAttr.Provider, 0)
            loParam = loDb.GetParameter(loConnAttr.Provider)

            With loParam
                .DbType = DbType.Binary
                .Direction = ParameterDirection.Input
                .ParameterName = "@Data"
                .Value = poUpdateParameter.UploadData
            End With

            With poUpdateParameter

                lcQuery = "UPDATE STORAGE_DATA_TABLE "
                lcQuery += " SET  ODATA=@Data "
                ' Clearing CURL_DATA makes ReadFile return the new ODATA bytes instead of
                ' downloading from a previously stored URL; CSTATUS is set back to '0'.
                lcQuery += " ,CSTATUS='0' "
                lcQuery += " ,CURL_DATA='' "
                If poUpdateParameter.OptionalSaveAs IsNot Nothing Then
                    lcQuery += String.Format(" ,CFILE_NAME='{0}' ", .OptionalSaveAs.FileName.Trim().Replace("'", "''"))
                    lcQuery += String.Format(" ,CFILE_EXTENSION='{0}' ", .OptionalSaveAs.FileExtension.Trim().Replace("'", "''"))
                End If
                ' getdate() stamps the update with the database server's clock, not the caller's.
                lcQuery += " ,DUPDATE_DATE=getdate() "
                lcQuery += String.Format(" ,CUPDATE_BY='{0}' ", .UserId.Trim().Replace("'", "''"))
                ' The WHERE has no delete-flag test; the existence check above already limited the
                ' update to a live row.
                lcQuery += String.Format(" WHERE CSTORAGE_ID='{0}' ", lcStorageId.Trim().Replace("'", "''"))

            End With

            With loCmd
                .CommandText = lcQuery
                .CommandType = CommandType.Text
                .Parameters.Add(loParam)
            End With

            loDb.SqlExecNonQuery(loConn, loCmd, False)

            ' Reached only when the update returned without error.
            loResult.StorageId = lcStorageId.Trim()

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loParam IsNot Nothing Then
                loParam = Nothing
            End If
            If loCmd IsNot Nothing Then
                loCmd.Parameters.Clear()
                loCmd.Dispose()
                loCmd = Nothing
            End If
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
            If loDb IsNot Nothing Then
                loDb = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function
    ''' <summary>
    ''' Removes a stored file: rows of database type are deleted outright, all others are only
    ''' flagged as deleted.
    ''' </summary>
    Public Shared Sub DeleteFile(poDeleteParameter As R_StorageCommon.R_DeleteParameter, pcConnectionName As String)
        Dim loEx As New R_Common.R_Exception()
        Dim loDb As New R_BackEnd.R_Db()
        Dim loConn As Common.DbConnection
        Dim lcQuery As String
        Dim lcStorageId As String
        Dim loResult As DataTable
        Dim llHardDelete As Boolean

        Try

            lcStorageId = poDeleteParameter.StorageId

            If String.IsNullOrWhiteSpace(pcConnectionName) Then
                loEx.Add("Err00", "Connection Name empty")
                Exit Try
            End If
            With poDeleteParameter
                If String.IsNullOrWhiteSpace(.UserId) Then
                    loEx.Add("Err07", "User Id empty")
                    Exit Try
                End If
                If String.IsNullOrWhiteSpace(lcStorageId) Then
                    loEx.Add("Err08", "Storage Id empty")
                    Exit Try
                End If
            End With

            loConn = loDb.GetConnection(pcConnectionName)

            ' Reads only the storage type; a deleted or unknown id returns no row and is reported
            ' as Err08.
            lcQuery = String.Format("Select CSTORAGE_TYPE from STORAGE_DATA_TABLE where CSTORAGE_ID='{0}' and LDELETE_FLAG=0", lcStorageId.Trim().Replace("'", "''"))
            loResult = loDb.SqlExecQuery(lcQuery, loConn, False, 0)
            If Not (loResult.Rows.Count > 0) Then
                loEx.Add("Err08", "Storage Id not found")
                Exit Try
            End If

            '"0" = database
            If loResult.Rows(0)(0).ToString() = "0" Then
                llHardDelete = True
            End If

            ' Type "0" rows are physically deleted. Any other type is soft-deleted by setting
            ' LDELETE_FLAG to 1, which hides the row from every lookup in this class. Example: a
            ' type "1" row stays in the table, but ReadFile then reports it as not found.
            With poDeleteParameter

                If llHardDelete Then
                    lcQuery = "DELETE STORAGE_DATA_TABLE "
                Else
                    lcQuery = "UPDATE STORAGE_DATA_TABLE "
                    lcQuery += " SET  LDELETE_FLAG=1 "
                    lcQuery += " ,CSTATUS='0' "
                    lcQuery += " ,DUPDATE_DATE=getdate() "
                    lcQuery += String.Format(" ,CUPDATE_BY='{0}' ", .UserId.Trim().Replace("'", "''"))
                End If

                ' The same WHERE clause closes either statement, so exactly one CSTORAGE_ID is
                ' affected.
                lcQuery += String.Format(" WHERE CSTORAGE_ID='{0}' ", lcStorageId.Trim().Replace("'", "''"))

            End With

            ' Uses the text-only overload, since no parameters are needed here.
            loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            ' The lookup table is disposed here because it stays assigned whether the method
            ' finished or left early after the lookup.
            If loResult IsNot Nothing Then
                loResult.Dispose()
                loResult = Nothing
            End If
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
            If loDb IsNot Nothing Then
                loDb = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Returns name, extension, URL and content for a live storage id, with the content downloaded
    ''' from the URL when one is stored.
    ''' </summary>
    Public Shared Function ReadFile(poReadParameter As R_StorageCommon.R_ReadParameter, pcConnectionName As String) As R_StorageCommon.R_ReadResult
        Dim loEx As New R_Common.R_Exception()
        Dim loDb As New R_BackEnd.R_Db()
        Dim loConn As Common.DbConnection
        Dim lcQuery As String
        Dim lcStorageId As String
        Dim loResult As R_StorageCommon.R_ReadResult

        Try
            lcStorageId = poReadParameter.StorageId

            If String.IsNullOrWhiteSpace(pcConnectionName) Then
                loEx.Add("Err00", "Connection Name empty")
                Exit Try
            End If
            With poReadParameter
                If String.IsNullOrWhiteSpace(lcStorageId) Then
                    loEx.Add("Err08", "Storage Id empty")
                    Exit Try
                End If
            End With

            loConn = loDb.GetConnection(pcConnectionName)

            ' Aliases map the columns onto the FileName, FileExtension, Url and Data properties of
            ' R_ReadResult.
            lcQuery = "Select FileName=CFILE_NAME, FileExtension=CFILE_EXTENSION, Url=CURL_DATA, Data=ODATA "
            lcQuery += " From STORAGE_DATA_TABLE Where CSTORAGE_ID ={0} and LDELETE_FLAG=0"
            loResult = loDb.SqlExecObjectQuery(Of R_StorageCommon.R_ReadResult)(lcQuery, loConn, False, lcStorageId.Trim()).FirstOrDefault()
            ' When no row matches, the error raised at the end stops the method before the Nothing
            ' result could be returned.
            If loResult Is Nothing Then
                loEx.Add("Err08", "Storage Id not found")
                Exit Try
            End If

            ' A stored URL takes priority: the downloaded bytes replace whatever ODATA held. A
            ' download failure is caught below and raised with the other errors.
            If Not String.IsNullOrWhiteSpace(loResult.Url) Then
                loResult.Data = _GetDataFromUrl(loResult.Url)
            End If

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
            If loDb IsNot Nothing Then
                loDb = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function
    ''' <summary>
    ''' Downloads the whole resource into memory as one byte array; the WebClient is disposed by
    ''' Using even if the download throws.
    ''' </summary>
    Private Shared Function _GetDataFromUrl(pcUrl As String) As Byte()
        Dim laData As Byte()

        ' Protocol settings are applied before the request, because they govern the connections
        ' the client opens.
        _SetSSL()

        Using loClient As New WebClient
            laData = loClient.DownloadData(pcUrl)
        End Using
        Return laData
    End Function
    ''' <summary>
    ''' Changes ServicePointManager globally, so every later web request in the process uses these
    ''' settings, not only downloads made by this class.
    ''' </summary>
    Private Shared Sub _SetSSL()
        ServicePointManager.Expect100Continue = True
        ' Assigns the combined flags, replacing any earlier value, so only TLS 1.2 and TLS 1.1
        ' stay enabled afterwards.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11
    End Sub

End Class
