Imports Mono.Data.Sqlite
Imports R_Storage
Imports R_StorageCommon

''' <summary>
''' Usage: StorageExample.exe [FOLDER]
''' Stores a file under a business key with 002's R_StorageUtility, lists the key's files, reads the
''' file back and deletes it. The database is FOLDER/storage-example.db (default: the program's
''' folder), made from 002's schema.sql when it is missing.
''' </summary>
Module Program
    ''' <summary>
    ''' Every storage call below passes this same name, so adding, listing, reading and deleting all
    ''' go through one connection setting.
    ''' </summary>
    Private Const CONN As String = "R_StorageConnectionString"

    Function Main(args As String()) As Integer
        Dim lcFolder = Path.GetFullPath(If(args.Length > 0, args(0), AppDomain.CurrentDomain.BaseDirectory))
        Dim lcDb = Path.Combine(lcFolder, "storage-example.db")
        ' Set before any storage call, so a connection string that uses |DataDirectory| points at
        ' the chosen folder and not the default one.
        AppDomain.CurrentDomain.SetData("DataDirectory", lcFolder)
        ' The schema runs only when the database file is missing; an existing file is used as it
        ' is.
        If Not File.Exists(lcDb) Then
            Using loConn As New SqliteConnection("Data Source=" & lcDb & ";Version=3")
                loConn.Open()
                ' schema.sql is always read from the program's own folder, even when FOLDER is
                ' given, and the whole script runs as one command.
                Using loCmd As New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")), loConn)
                    loCmd.ExecuteNonQuery()
                End Using
            End Using
        End If

        Try
            Dim loAdd As New R_AddParameter With {.StorageType = R_EStorageType.Database, .FileName = "hello", .FileExtension = "txt",
                .UploadData = Encoding.UTF8.GetBytes("Hello from 002"), .UserId = "example"}
            With loAdd.BusinessKeyParameter
                .CCOMPANY_ID = "RCD"
                .CDATA_TYPE = "EXAMPLE"
                .CKEY01 = "DOC001"
            End With
            ' The returned StorageId is the only handle kept for the read and the delete further
            ' down.
            Dim lcId = R_StorageUtility.AddFile(loAdd, CONN).StorageId
            Console.WriteLine("Stored:  " & lcId)

            ' The same BusinessKeyParameter object that was stored is reused as the filter, so the
            ' listing covers files under RCD/EXAMPLE/DOC001.
            For Each loFile In R_StorageUtility.GetStoragesByBusinessKey(loAdd.BusinessKeyParameter, CONN)
                Console.WriteLine("Listed:  {0} {1}.{2} (key {3}/{4}/{5})", loFile.StorageId, loFile.FileName, loFile.FileExtension,
                                  loFile.CCOMPANY_ID, loFile.CDATA_TYPE, loFile.CKEY01)
            Next

            Dim loRead = R_StorageUtility.ReadFile(New R_ReadParameter With {.StorageId = lcId}, CONN)
            Console.WriteLine("Read:    {0}.{1} = ""{2}""", loRead.FileName, loRead.FileExtension, Encoding.UTF8.GetString(loRead.Data))

            R_StorageUtility.DeleteFile(New R_DeleteParameter With {.StorageId = lcId, .UserId = "example"}, CONN)
            Console.WriteLine("Deleted: {0}; files left under the key: {1}", lcId,
                              R_StorageUtility.GetStoragesByBusinessKey(loAdd.BusinessKeyParameter, CONN).Count)
        Catch ex As R_Common.R_Exception
            ' Only R_Exception is caught here; its ErrorList entries go to stderr, and the program
            ' returns 1 instead of 0.
            For Each loErr In ex.ErrorList
                Console.Error.WriteLine(loErr.ErrNo & " " & loErr.ErrDescp)
            Next
            Return 1
        End Try
        Return 0
    End Function
End Module
