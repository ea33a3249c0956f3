Imports System.Data.SQLite

Module Database

    Public bDBInitialized As Boolean = False
    Public DBConnectionMain As SQLiteConnection

    ''' <summary>Opens the plug-in's SQLite file under HomeSeer's Data folder, creating it if need be.</summary>
    Public Function InitializeMainDatabase() As Boolean
        Try
            Dim strDataSource As String = hspi_utils.FixPath(String.Format("{0}\Data\{1}\{1}.db3", hs.GetAppPath, "ultralighting3"))
            DBConnectionMain = New SQLiteConnection(String.Format("Data Source={0}", strDataSource))
            DBConnectionMain.Open()
            Return True
        Catch ex As Exception
            ' Errors are logged here, not thrown, so callers learn of a failure only from the
            ' False result.
            ProcessError(ex, "InitializeMainDatabase")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the SQL on the shared connection, so InitializeMainDatabase must have succeeded first;
    ''' errors here reach the caller.
    ''' </summary>
    Public Function QueryDatabase(ByVal strSQL As String) As DataSet
        Dim ds As New DataSet
        Using da As New SQLiteDataAdapter(strSQL, DBConnectionMain)
            da.Fill(ds)
        End Using
        Return ds
    End Function

    Private ReadOnly Epoch As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

    ''' <summary>Seconds since 1970-01-01 UTC.</summary>
    Public Function ConvertDateTimeToEpoch(ByVal dateTime As Date) As Long
        ' Local times are made UTC first, and Floor rounds fractions down, so 1.9 seconds after
        ' the epoch gives 1 and 0.5 seconds before it gives -1.
        Return CLng(Math.Floor((dateTime.ToUniversalTime - Epoch).TotalSeconds))
    End Function

    Public Function ConvertEpochToDateTime(ByVal epochSeconds As Long) As Date
        ' The result is local time, so this reverses ConvertDateTimeToEpoch, less any fractional
        ' seconds.
        Return Epoch.AddSeconds(epochSeconds).ToLocalTime
    End Function

End Module
