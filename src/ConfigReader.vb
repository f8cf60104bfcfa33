''' <summary>
''' Settings read from the resource store
''' </summary>
Friend Module ConfigReader

  Friend Function ReadIntSetting() As Int32
    ' Reads a store value through a fresh ResourceCache stream; DirectCast throws unless the
    ' stored object is a boxed Int32.
    Return DirectCast(ResourceCache.GetStore().GetValue(ResourceCache.GetResourceStream(), "gu$uGFkPJ'", Nothing), Int32)
  End Function

  Friend Function ReadTextSetting() As String
    ' Same lookup with a different key; DirectCast requires a String value.
    Return DirectCast(ResourceCache.GetStore().GetValue(ResourceCache.GetResourceStream(), "gtpoFh:^MY", Nothing), String)
  End Function

  Friend Function ReadPathSetting() As String
    Return DirectCast(ResourceCache.GetStore().GetValue(ResourceCache.GetResourceStream(), "gtCQA&)#\'", Nothing), String)
  End Function

  Friend Function GetDefaultLabel() As String
    ' Fetches a fixed entry from StringTable.
    Return StringTable.GetString(2078640597)
  End Function

End Module
