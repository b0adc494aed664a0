' The tests share the local servers' ports and the stand-in's data, so they must not run at once.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Begins behind the licence check, as the library's caller may: a CacheFunction whose Factory is
''' a connected stand-in Factory.
''' </summary>
Friend Module Behind
    Friend Function ConnectedCacheFunction() As WebFunction.CacheFunction
        Dim factory As New CacheActiveX.Factory
        factory.Connect("cn_iptcp:localhost[1972]:WATATUMI")
        Dim cacheFunction As New WebFunction.CacheFunction
        cacheFunction.Factory = factory
        Return cacheFunction
    End Function
End Module
