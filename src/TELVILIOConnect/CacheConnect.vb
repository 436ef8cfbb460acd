Namespace Global.TELVILIOConnect
    ''' <summary>
    ''' Cache of query results, keyed by the SQL text and the parameter values. CacheExpiryTime gives
    ''' how long, in seconds, a result asked for with caching is kept.
    ''' </summary>
    Public Class CacheConnect
        Public Enum CacheExpiryTime
            None = 0
            VeryShort = 10
            [Short] = 60
            FiveMinutes = 300
            normal = 600
            Slow = 1800
            Hours5 = 18000
        End Enum

        Private Shared ReadOnly _Items As New Dictionary(Of String, KeyValuePair(Of Date, DataTable))

        Public Shared Function GetTable(ByVal Key As String) As DataTable
            SyncLock _Items
                Dim Item As KeyValuePair(Of Date, DataTable)
                If _Items.TryGetValue(Key, Item) Then
                    If Item.Key > Now Then Return Item.Value.Copy()
                    _Items.Remove(Key)
                End If
            End SyncLock
            Return Nothing
        End Function

        Public Shared Sub SetTable(ByVal Key As String, ByVal dt As DataTable, ByVal Expiry As CacheExpiryTime)
            If Expiry <= 0 Then Return
            SyncLock _Items
                _Items(Key) = New KeyValuePair(Of Date, DataTable)(Now.AddSeconds(Expiry), dt.Copy())
            End SyncLock
        End Sub

        Public Shared Sub Clear()
            SyncLock _Items
                _Items.Clear()
            End SyncLock
        End Sub
    End Class
End Namespace
