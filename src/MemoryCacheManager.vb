Imports System
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports System.Runtime.Caching
 
Public Class MemoryCacheManager
    Implements ICacheManager
    ''' <summary>
    ''' All instances share the process-wide MemoryCache.Default, so keys are global.
    ''' </summary>
    Protected ReadOnly Property Cache() As ObjectCache
        Get
            Return MemoryCache.[Default]
        End Get

    End Property

    Public Function [Get](Of T)(key As String) As T Implements ICacheManager.Get
        ' Throws InvalidCastException when the stored item is not a T.
        Return DirectCast(Cache(key), T)
    End Function

    Public Sub [Set](key As String, data As Object, cacheTime As Integer) Implements ICacheManager.Set
        ' Nothing is never cached, and the call simply returns.
        If data Is Nothing Then
            Return
        End If
        Dim policy = New CacheItemPolicy()
        ' cacheTime is in minutes and absolute; for example, 10 expires the entry ten minutes
        ' after Set, regardless of reads.
        policy.AbsoluteExpiration = DateTime.Now + TimeSpan.FromMinutes(cacheTime)
        ' ObjectCache.Add keeps an existing entry with the same key and its expiry.
        Cache.Add(New CacheItem(key, data), policy)
    End Sub

    Public Function IsSet(key As String) As Boolean Implements ICacheManager.IsSet
        Return Cache.Contains(key)
    End Function

    Public Sub Remove(key As String) Implements ICacheManager.Remove
        Cache.Remove(key)
    End Sub

    Public Sub RemoveByPattern(pattern As String) Implements ICacheManager.RemoveByPattern
        ' The pattern is case-insensitive and may match anywhere in a key.
        Dim regex As New Regex(pattern, RegexOptions.Singleline Or RegexOptions.Compiled Or RegexOptions.IgnoreCase)
        Dim keysToRemove As New List(Of String)()

        For Each item As KeyValuePair(Of String, Object) In Cache
            If regex.IsMatch(item.Key) Then
                keysToRemove.Add(item.Key)
            End If
        Next


        ' Matching keys are removed after enumeration ends, not during it.
        For Each key As String In keysToRemove
            Remove(key)
        Next

    End Sub

    Public Sub Clear() Implements ICacheManager.Clear
        For Each item As KeyValuePair(Of String, Object) In Cache
            Remove(item.Key)
        Next
    End Sub
End Class
