''' <summary>
''' The licence check. A key unlocks the component when its SHA-256 hash, as hex text, equals
''' the encrypted access value. The key is kept under HKEY_CURRENT_USER\AccessSubKey, so an
''' unlock lasts from run to run.
''' </summary>
Friend Class DllUnlocker
    Private Const KEY_VALUE_NAME As String = "UnlockKey"
    Private _EncryptedAccessValue As String
    Private _AccessSubKey As String
    Private _IsUnlocked As Boolean

    Friend Sub New(ByVal EncryptedAccessValue As String, ByVal AccessSubKey As String)
        Me._EncryptedAccessValue = EncryptedAccessValue
        Me._AccessSubKey = AccessSubKey
        Me._IsUnlocked = _KeyMatches(_ReadKeptKey())
    End Sub

    Private Function _KeyMatches(ByVal Key As String) As Boolean
        If IsNothing(Key) Then Return False
        Using Hasher As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create
            Dim Hash As Byte() = Hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Key))
            Return BitConverter.ToString(Hash).Replace("-", "") = Me._EncryptedAccessValue.ToUpper
        End Using
    End Function

    Private Function _ReadKeptKey() As String
        Using SubKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Me._AccessSubKey)
            If IsNothing(SubKey) Then Return Nothing
            Return CStr(SubKey.GetValue(KEY_VALUE_NAME))
        End Using
    End Function

    ''' <summary>
    ''' A wrong key leaves the state as it was and returns False.
    ''' </summary>
    Friend Function UnlockDLL(ByVal Key As String) As Boolean
        If Not _KeyMatches(Key) Then Return False
        Using SubKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Me._AccessSubKey)
            SubKey.SetValue(KEY_VALUE_NAME, Key)
        End Using
        Me._IsUnlocked = True
        Return True
    End Function

    Friend ReadOnly Property IsDLLUnlocked() As Boolean
        Get
            Return Me._IsUnlocked
        End Get
    End Property

    ''' <summary>
    ''' Locks the component when the kept key is gone or no longer matches.
    ''' </summary>
    Friend Sub LockDLLIfProtectionHasBeenRemoved()
        If Not _KeyMatches(_ReadKeptKey()) Then Me._IsUnlocked = False
    End Sub
End Class
