''' <summary>
''' Checks the licence lock at two levels. Through the service, a wrong or empty key is refused, the
''' service stays locked, and both a built label request and a predefined test request report "DLL
''' HAS NOT BEEN UNLOCKED". Directly on DllUnlocker, the second test first deletes its registry
''' subkey so it starts locked. It then shows that a kept key survives into a new instance, and that
''' deleting the subkey relocks the component.
''' </summary>
Public Class DllUnlockerTests

    <Fact> Public Sub ServiceRefusesKeysAndStaysLocked()
        Dim Service As USPSExpressMailService = ServiceOnStub()
        Assert.False(Service.UnlockComponent(TEST_KEY))
        Assert.False(Service.UnlockComponent(""))
        Assert.False(Service.IsUnlocked)
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", Service.ExpressLabelRequest(NewTransaction(USPSExpressMailService.ImageTypes.GIF)).TransactionErrorMessage)
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", Service.PreDefinedExpressTestRequest1().TransactionErrorMessage)
    End Sub

    <Fact> Public Sub UnlockIsKeptAndLockedOnceTheKeptKeyIsRemoved()
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(TEST_SUBKEY, False)
        Dim Protection As New DllUnlocker(TEST_ACCESS_VALUE, TEST_SUBKEY)
        Assert.False(Protection.IsDLLUnlocked)
        Assert.False(Protection.UnlockDLL("wrong key"))
        Assert.False(Protection.IsDLLUnlocked)
        Assert.True(Protection.UnlockDLL(TEST_KEY))
        Assert.True(Protection.IsDLLUnlocked)

        Dim Again As New DllUnlocker(TEST_ACCESS_VALUE, TEST_SUBKEY)
        Assert.True(Again.IsDLLUnlocked)
        Assert.False(New DllUnlocker("another access value", TEST_SUBKEY).IsDLLUnlocked)

        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(TEST_SUBKEY)
        Again.LockDLLIfProtectionHasBeenRemoved()
        Assert.False(Again.IsDLLUnlocked)
    End Sub
End Class
