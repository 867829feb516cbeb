' Reads and writes named settings in the Registry table and keeps a cache of them that all
' instances share. The constructor loads every cache-flagged row for its site into
' dctRegistryCache: rows for station 0 or its own station, and for user 0 or its own user.
' GetSettingDB answers from that cache when it can, otherwise queries the table, and returns a
' default when no row matches. SaveSettingDB and DeleteSettingDB change one row keyed by station,
' user and name, with an optional prior-value condition, and then update or drop the cache entry.
Imports System.Data.SqlServerCe

Public Class Registry
    Private _iSiteID As Long
    Private _iStationID As Long
    Private _iUserID As Long

    ''' <summary>
    ''' Shared by every Registry instance, so constructing another one with different IDs adds or
    ''' overwrites entries the first one sees. Keys and values are stored trimmed.
    ''' </summary>
    Shared dctRegistryCache As New Hashtable

    Public Sub New(ByVal Database As Database, ByVal iSiteID As Long, ByVal iStationID As Long, ByVal iUserID As Long)
        _iSiteID = iSiteID
        _iStationID = iStationID
        _iUserID = iUserID

        ' Station 0 and user 0 mark rows that apply to every station or user, so those rows load
        ' alongside this station's and this user's rows. When two rows share a name, the one read
        ' last stays in the cache.
        Dim Reader As SqlCeDataReader = Database.GetReader("SELECT Name, Value FROM Registry WHERE SiteID = " & iSiteID.ToString & _
                                                           " AND (StationID = 0 OR StationID = " & iStationID.ToString & ") AND (UserID = 0 OR UserID = " & iUserID.ToString & ") AND CacheItem = 1")
        Try
            Do While Reader.Read
                If dctRegistryCache.ContainsKey(Trim(Reader.Item("Name"))) Then
                    dctRegistryCache(Trim(Reader.Item("Name"))) = Trim(Reader.Item("Value"))
                Else
                    dctRegistryCache.Add(Trim(Reader.Item("Name")), Trim(Reader.Item("Value")))
                End If
            Loop
        Finally
            ' Finally closes the reader even when a row fails to load.
            Reader.Close()
        End Try

    End Sub

    Public Function GetSettingDB(ByVal sName As String, ByVal sDefaultValue As String, ByVal Database As Database, Optional ByVal UseCache As Boolean = True) As String
        Try

            ' When UseCache is False the cache is skipped and the database value is returned, but
            ' the cache is not refreshed with it.
            If UseCache = True And dctRegistryCache.ContainsKey(sName) Then
                ' A cached DBNull comes back as an empty string, not as the default.
                If IsDBNull(dctRegistryCache(sName)) Then
                    Return ""
                Else
                    Return CType(dctRegistryCache(sName), String)
                End If
            End If

            Dim iCount As Long
            ' Counting first tells a missing row apart from a stored value; when no row matches,
            ' sDefaultValue is returned.
            iCount = Database.SQLScalar("SELECT Count(Value) FROM Registry WHERE (StationID = 0 OR StationID = " & _iStationID.ToString & ") AND (UserID = 0 OR UserID = " & _iUserID.ToString & ") AND Name = '" & Replace(Trim(sName), "'", "''") & "' ")

            If iCount > 0 Then
                Return Database.SQLScalar("SELECT Value FROM Registry WHERE (StationID = 0 OR StationID = " & _iStationID.ToString & ") AND (UserID = 0 OR UserID = " & _iUserID.ToString & ") AND Name = '" & Replace(Trim(sName), "'", "''") & "' ")
            Else
                Return sDefaultValue
            End If

        Catch ex As Exception
            Debug.WriteLine(ex.ToString)
            ' Any exception returns this fixed text instead of sDefaultValue.
            Return "BAD REGISTRY VALUE"
        End Try
    End Function

    Public Function GetSettingDBSafe(ByVal sName As String, ByVal sDefaultValue As String, ByVal Database As Database) As String
        ' Always reads from the database and never from the cache.
        Return GetSettingDB(sName, sDefaultValue, Database, False)
    End Function


    Public Function SaveSettingDB(ByVal sName As String, ByVal sValue As String, ByVal iSiteID As Long, ByVal iStationID As Long, ByVal iUserID As Long, _
                                  ByVal bSiteWideSetting As Boolean, ByVal bAllUsersSetting As Boolean, ByVal Database As Database, Optional ByVal Cache As Boolean = True, Optional ByVal sPriorValue As String = "") As String
        Dim iCount As Integer
        Dim lStation As Long
        Dim lUser As Long
        Dim sQuery As New System.Text.StringBuilder

        ' A site-wide save stores StationID 0 and an all-users save stores UserID 0, the same
        ' zeros that lookups treat as applying to everyone.
        If bSiteWideSetting Then
            lStation = 0
        Else
            lStation = iStationID
        End If

        If bAllUsersSetting Then
            lUser = 0
        Else
            lUser = iUserID
        End If


        Try
            ' Whether to insert or update depends on a row with exactly this station, user and
            ' name; unlike lookups, 0 is not also matched here.
            iCount = CInt(Database.SQLScalar("SELECT COUNT(Name) FROM Registry WHERE StationID = " & lStation.ToString & " AND UserID = " & lUser.ToString & " AND Name = '" & Replace(Trim(sName), "'", "''") & "' "))

            If iCount < 1 Then
                'If no record, insert row to db
                Database.SqlNonQuery("INSERT INTO Registry (SiteID, StationID, UserID, Name, Value) VALUES (0," & lStation.ToString & "," & lUser.ToString & ", '" & Replace(Trim(sName), "'", "''") & "', '" & Replace(Trim(sValue), "'", "''") & "')")
            Else
                ' Both the insert and the update write SiteID 0.
                sQuery.Append("UPDATE Registry SET SiteID = 0, StationID = ")
                sQuery.Append(lStation.ToString)
                sQuery.Append(", UserID = ")
                sQuery.Append(lUser.ToString)
                sQuery.Append(", Name = '")
                sQuery.Append(Replace(Trim(sName), "'", "''"))
                sQuery.Append("', Value = '")
                sQuery.Append(Replace(Trim(sValue), "'", "''"))
                sQuery.Append("' ")
                sQuery.Append(" WHERE StationID = ")
                sQuery.Append(lStation.ToString)
                sQuery.Append(" AND UserID = ")
                sQuery.Append(lUser.ToString)
                sQuery.Append(" AND Name = '")
                sQuery.Append(Replace(Trim(sName), "'", "''"))
                sQuery.Append("'")
                ' A non-empty sPriorValue makes the update apply only while the stored value still
                ' equals it. An empty string adds no condition. An update that changes no row
                ' leaves the cache as it is.
                If sPriorValue.Length > 0 Then
                    sQuery.Append(" AND Value = '")
                    sQuery.Append(Replace(sPriorValue, "'", "''"))
                    sQuery.Append("'")
                End If

                If Database.SqlNonQuery(sQuery.ToString) = 0 Then Cache = False

            End If
            ' After an insert, or an update that changed a row, the trimmed value replaces or adds
            ' the cache entry.
            If Cache = True Then
                If dctRegistryCache.ContainsKey(Trim(sName)) Then
                    dctRegistryCache(Trim(sName)) = Trim(sValue)
                Else
                    dctRegistryCache.Add(Trim(sName), Trim(sValue))
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function DeleteSettingDB(ByVal sName As String, ByVal iSiteID As Long, ByVal iStationID As Long, ByVal iUserID As Long, _
                                   ByVal bSiteWideSetting As Boolean, ByVal bAllUsersSetting As Boolean, ByVal Database As Database, Optional ByVal Cache As Boolean = True, Optional ByVal sPriorValue As String = "") As String
        Dim lStation As Long
        Dim lUser As Long
        Dim sQuery As String

        If bSiteWideSetting Then
            lStation = 0
        Else
            lStation = iStationID
        End If

        If bAllUsersSetting Then
            lUser = 0
        Else
            lUser = iUserID
        End If

        Try

            sQuery = "DELETE FROM Registry WHERE StationID = " & lStation.ToString & " AND UserID = " & lUser.ToString & " AND Name = '" & Replace(Trim(sName), "'", "''") & "'"
            If sPriorValue.Length > 0 Then
                sQuery = sQuery & " AND Value = '" & Replace(sPriorValue, "'", "''") & "'"
            End If
            ' The cache entry is dropped whenever Cache is True, whatever number of rows the
            ' DELETE removed.
            Database.SqlNonQuery(sQuery)

            If Cache = True Then
                If dctRegistryCache.ContainsKey(Trim(sName)) Then
                    dctRegistryCache.Remove(Trim(sName))
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function SaveSettingDB(ByVal sName As String, ByVal sValue As String, ByVal Database As Database, Optional ByVal Cache As Boolean = True) As String
        ' Saves a setting for every station and every user; the 0 station and user arguments are
        ' ignored because both flags are True.
        SaveSettingDB(sName, sValue, _iSiteID, 0, 0, True, True, Database, Cache)
    End Function


    Public Function SaveSettingDBSafe(ByVal sName As String, ByVal sValue As String, ByVal sPriorValue As String, ByVal Database As Database, ByVal Cache As Boolean) As String
        ' Only the update branch applies sPriorValue. When no row exists yet, the value is
        ' inserted without any comparison.
        SaveSettingDB(sName, sValue, _iSiteID, 0, 0, True, True, Database, Cache, sPriorValue)
    End Function

End Class
