' Schema and data migration helpers that take a late-bound connection object: they add columns to
' _Layers, create the _RecycleBin table, and rewrite date strings stored in _Bookings. Each
' routine wraps its work in Try blocks, so a repeat run where a column already exists does not
' stop the caller. The two date normalizers read every row first, close the reader, and then issue
' one parameterized UPDATE per changed row.
Partial Module _Misc

    ' ============================================================
#Region "Additional Migration Helpers"
    ' ============================================================

    ''' <summary>Ensures the _Layers table has an 'opacity' column.</summary>
    Public Sub EnsureLayerOpacityColumn(cn As Object)
        Try
            ' The fourth argument is a SQLite-style type and the fifth the other dialect's type,
            ' matching the split in EnsureRecycleBinTable. Existing rows pick up 1.0 through the
            ' default.
            Dim sql = AlterAddColumnSQL(cn, "_Layers", "opacity", "REAL DEFAULT 1.0", "FLOAT DEFAULT 1.0")
            ExecuteStatement(cn, sql)
        Catch ex As Exception
            ' Column already exists — expected on subsequent runs
        End Try
    End Sub

    ''' <summary>Adds scope and floor_id columns to _Layers if missing and sets an empty scope to 'global'.</summary>
    Public Sub EnsureLayerScopeColumns(cn As Object)
        Try
            ' The 'global' default applies to rows added after this column exists.
            Dim sql = AlterAddColumnSQL(cn, "_Layers", "scope", "TEXT DEFAULT 'global'", "NVARCHAR(20) DEFAULT 'global'")
            ExecuteStatement(cn, sql)
        Catch ex As Exception
            ' Column already exists — expected on subsequent runs
        End Try
        Try
            ' floor_id has no default, so existing rows are left NULL.
            Dim sql = AlterAddColumnSQL(cn, "_Layers", "floor_id", "TEXT", "NVARCHAR(255)")
            ExecuteStatement(cn, sql)
        Catch ex As Exception
            ' Column already exists — expected on subsequent runs
        End Try
        ' This runs even when both ALTERs failed, so it also backfills rows whose scope is NULL or
        ' '', for example a scope of '' becomes 'global'.
        Try
            Dim sql = "UPDATE [_Layers] SET [scope] = 'global' WHERE [scope] IS NULL OR [scope] = ''"
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Creates the _RecycleBin table if it does not exist.</summary>
    Public Sub EnsureRecycleBinTable(cn As Object)
        Try
            ' TableExists guards both branches. Only the SQLite statement also carries IF NOT
            ' EXISTS.
            If Not TableExists("_RecycleBin", cn) Then
                Dim sql As String
                If TypeOf cn Is Data.SQLite.SQLiteConnection Then
                    sql = "CREATE TABLE IF NOT EXISTS [_RecycleBin] (recycle_id TEXT, entity_type TEXT, entity_id TEXT, entity_name TEXT, snapshot_json TEXT, deleted_by TEXT, deleted_date TEXT, image_files TEXT)"
                Else
                    sql = "CREATE TABLE [_RecycleBin] (recycle_id NVARCHAR(255), entity_type NVARCHAR(50), entity_id NVARCHAR(255), entity_name NVARCHAR(500), snapshot_json NTEXT, deleted_by NVARCHAR(255), deleted_date NVARCHAR(50), image_files NVARCHAR(2000))"
                End If
                Dim cmd = cn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            End If
        Catch ex As Exception
            ' Unlike the column helpers, a failure here is passed to LogMigrationFailure rather
            ' than discarded.
            LogMigrationFailure(cn, "EnsureRecycleBinTable", ex)
        End Try
    End Sub

    ''' <summary>Normalizes the date/time strings in _Bookings.StartTime and _Bookings.EndTime
    ''' (SQLite only) with NormalizeDateTimeString.
    ''' Only rows whose values change are rewritten.</summary>
    Public Sub NormalizeBookingDates(cn As Object)
        ' Only SQLite connections are touched. For any other connection this method does nothing.
        If TypeOf cn Is Data.SQLite.SQLiteConnection Then
            Try
                Dim selCmd = cn.CreateCommand()
                selCmd.CommandText = "SELECT booking_id, StartTime, EndTime FROM _Bookings"
                Dim reader = selCmd.ExecuteReader()
                ' Each entry holds booking_id, the normalized start and the normalized end, in
                ' that order, which the update loop reads as t(0), t(1) and t(2).
                Dim toFix As New List(Of String())
                Do While reader.Read()
                    Dim bookingId = "" & reader("booking_id")
                    Dim s = "" & reader("StartTime")
                    Dim e = "" & reader("EndTime")
                    Dim nS = NormalizeDateTimeString(s)
                    Dim nE = NormalizeDateTimeString(e)
                    ' A row is queued only if either value differs after normalizing, so rows
                    ' already in normal form cause no write.
                    If nS <> s OrElse nE <> e Then
                        toFix.Add({bookingId, nS, nE})
                    End If
                Loop
                ' Every pending change is collected and the reader closed before any UPDATE runs,
                ' so no write is issued on the connection while the select is still open.
                reader.Close()
                selCmd.Dispose()
                For Each t In toFix
                    Dim updCmd = cn.CreateCommand()
                    ' Values go in as parameters rather than being spliced into the SQL text.
                    updCmd.CommandText = "UPDATE _Bookings SET StartTime=@s, EndTime=@e WHERE booking_id=@id"
                    updCmd.Parameters.AddWithValue("@s", t(1))
                    updCmd.Parameters.AddWithValue("@e", t(2))
                    updCmd.Parameters.AddWithValue("@id", t(0))
                    updCmd.ExecuteNonQuery()
                    updCmd.Dispose()
                Next
            Catch
            End Try
        End If
    End Sub

    ''' <summary>Normalizes the date strings in the _Bookings recurrence columns
    ''' with NormalizeDateOnlyString.
    ''' Only rows whose values change are rewritten.</summary>
    Public Sub NormalizeRecurrenceDates(cn As Object)
        ' There is no provider check here, unlike NormalizeBookingDates, so this runs against
        ' whatever connection is passed in.
        Try
            Dim selCmd = cn.CreateCommand()
            selCmd.CommandText = "SELECT booking_id, recurrence_start, recurrence_end FROM _Bookings"
            Dim reader = selCmd.ExecuteReader()
            Dim toFix As New List(Of String())
            Do While reader.Read()
                Dim bookingId = "" & reader("booking_id")
                Dim rs = "" & reader("recurrence_start")
                Dim re = "" & reader("recurrence_end")
                Dim nRs = NormalizeDateOnlyString(rs)
                Dim nRe = NormalizeDateOnlyString(re)
                ' The same rule applies as for StartTime and EndTime: a row is rewritten only when
                ' either recurrence date changes.
                If nRs <> rs OrElse nRe <> re Then
                    toFix.Add({bookingId, nRs, nRe})
                End If
            Loop
            ' The reader is closed before the updates for the same reason as in
            ' NormalizeBookingDates.
            reader.Close()
            selCmd.Dispose()
            For Each t In toFix
                Dim updCmd = cn.CreateCommand()
                updCmd.CommandText = "UPDATE _Bookings SET recurrence_start=@s, recurrence_end=@e WHERE booking_id=@id"
                updCmd.Parameters.AddWithValue("@s", t(1))
                updCmd.Parameters.AddWithValue("@e", t(2))
                updCmd.Parameters.AddWithValue("@id", t(0))
                updCmd.ExecuteNonQuery()
                updCmd.Dispose()
            Next
        Catch
        End Try
    End Sub

#End Region ' Additional Migration Helpers


End Module
