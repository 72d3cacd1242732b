''' <summary>
''' Exercises MemoryCacheManager through ICacheManager and the SendMessage page's
''' ConvertBytesToImageFile directly, without the site. Get calls its loader only while nothing is
''' stored, and a Nothing result is not kept. Two misses give two loads; then the eleventh load
''' returns late and is stored, and the next Get answers from the cache, leaving loads at 11.
''' RemoveByPattern treats its pattern as a case-insensitive regular expression, so ^omuser_ removes
''' both OMUser_ keys but not OMUserPhoto_1_a. Nothing leaves the file untouched, and shorter bytes
''' replace the whole file rather than just its start.
''' </summary>
Public Class PartTests
    <Fact>
    Public Sub CacheGet_LoadsOnce_AndLoadsAgainWhenNothingWasStored()
        Dim cache As ICacheManager = New MemoryCacheManager
        Dim loads = 0
        Dim load As Func(Of String) = Function()
                                          loads += 1
                                          Return If(loads > 10, "late", Nothing)
                                      End Function
        Dim key = "test_" & Guid.NewGuid().ToString()
        Assert.Null(cache.Get(key, load))
        Assert.Null(cache.Get(key, load))
        Assert.Equal(2, loads)
        loads = 10
        Assert.Equal("late", cache.Get(key, 5, load))
        Assert.Equal("late", cache.Get(key, load))
        Assert.Equal(11, loads)
    End Sub

    <Fact>
    Public Sub CacheRemoval_ByKey_ByPattern_AndClear()
        Dim cache As ICacheManager = New MemoryCacheManager
        For Each key In {"OMUser_1_a", "OMUser_2_b", "OMUserPhoto_1_a", "other"}
            cache.Set(key, key, 60)
        Next
        cache.RemoveByPattern("^omuser_")
        Assert.Equal({False, False, True, True}, {"OMUser_1_a", "OMUser_2_b", "OMUserPhoto_1_a", "other"}.Select(AddressOf cache.IsSet))
        cache.Remove("other")
        Assert.False(cache.IsSet("other"))
        cache.Clear()
        Assert.False(cache.IsSet("OMUserPhoto_1_a"))
    End Sub

    <Fact>
    Public Sub ConvertBytesToImageFile_WritesTheBytes_NullDataLeavesTheFile_AndShorterDataReplacesIt()
        Dim path = IO.Path.GetTempFileName()
        Dim page As New SendMessage()
        page.ConvertBytesToImageFile(New Byte() {1, 2, 3}, path)
        Assert.Equal(New Byte() {1, 2, 3}, IO.File.ReadAllBytes(path))
        page.ConvertBytesToImageFile(Nothing, path)
        Assert.Equal(New Byte() {1, 2, 3}, IO.File.ReadAllBytes(path))
        page.ConvertBytesToImageFile(New Byte() {4}, path)
        Assert.Equal(New Byte() {4}, IO.File.ReadAllBytes(path))
        IO.File.Delete(path)
    End Sub
End Class
