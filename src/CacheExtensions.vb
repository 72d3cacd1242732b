Imports System
''' <summary>
''' Cache extensions
''' </summary>
Public Module CacheExtensions
    ''' <summary>
    ''' Gets or sets the value associated with the specified key.
    ''' </summary>
    ''' <typeparam name="T">Type</typeparam>
    ''' <param name="cacheManager">Cache manager</param>
    ''' <param name="key">The key of the value to get.</param>
    ''' <param name="acquire">Function to load item if it's not in the cache yet</param>
    ''' <returns>The value associated with the specified key.</returns>
    <System.Runtime.CompilerServices.Extension>
    Public Function [Get](Of T)(cacheManager As ICacheManager, key As String, acquire As Func(Of T)) As T
        Return [Get](cacheManager, key, 60, acquire)
    End Function

    ''' <summary>
    ''' Gets or sets the value associated with the specified key.
    ''' </summary>
    ''' <typeparam name="T">Type</typeparam>
    ''' <param name="cacheManager">Cache manager</param>
    ''' <param name="key">The key of the value to get.</param>
    ''' <param name="acquire">Function to load item if it's not in the cache yet.</param>
    ''' <param name="cacheTime">Cache time in minutes (if 0, value will be never cached)</param>
    ''' <returns>The value associated with the specified key.</returns>
    <System.Runtime.CompilerServices.Extension>
    Public Function [Get](Of T)(cacheManager As ICacheManager, key As String, cacheTime As Integer, acquire As Func(Of T)) As T
        If cacheManager.IsSet(key) Then
            Return cacheManager.[Get](Of T)(key)
        End If

        Dim result As T = acquire()


        cacheManager.[Set](key, result, cacheTime)
        Return result
    End Function

End Module
