Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Reflection


Friend Class LicenseManager


    ''' <summary>
    ''' These two flags together make up the license state. A valid hashed key sets not-trial and
    ''' unlocked. A stored date that is still in range sets trial and unlocked. Each failure path
    ''' sets trial and locked.
    ''' </summary>
    Private m_IsTrial As Boolean = True
    Private m_IsUnlocked As Boolean = False
    ''' <summary>
    ''' Counts calls to RefreshLicenseState made while in the trial-unlocked state, so that the
    ''' registry is re-read only on every fifth such call.
    ''' </summary>
    Private m_CheckCounter As Integer = 0

    ''' <summary>
    ''' Guards the flags and counter inside RefreshLicenseState; ValidateUnlockKey and IsDLLUnlocked
    ''' read and write the flags without taking it.
    ''' </summary>
    Private m_mutex As New System.Threading.Mutex()

    Private m_RegistryPath As String
    Private Const PrivateKeyResource As String = "PR.xml"
    Private Const PublicKeyResource As String = "PU.xml"
    ''' <summary>
    ''' Base64 text whose decoded ASCII form is appended to the key's first part before hashing in
    ''' ValidateUnlockKey.
    ''' </summary>
    Private m_HashAddition As String

    Public Sub New(ByVal HashAddition As String, ByVal RegistryPath As String)
        Me.m_RegistryPath = RegistryPath
        Me.m_HashAddition = HashAddition
    End Sub

    ''' <summary>
    ''' Only the trial-unlocked state is rechecked; a fully unlocked or a locked state passes
    ''' through unchanged.
    ''' </summary>
    Friend Sub RefreshLicenseState()
        ' Wait till no other thread is using the data members of this object
        m_mutex.WaitOne()

        Try
            If (Me.m_IsUnlocked = True) AndAlso (Me.m_IsTrial = True) Then
                Me.m_CheckCounter = Me.m_CheckCounter + 1
                ' The counter starts at 0, so calls 5, 10, 15 and so on reach the registry;
                ' resetting to 0 keeps it from growing.
                If Me.m_CheckCounter Mod 5 = 0 Then
                    Me.m_CheckCounter = 0
                    Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Me.m_RegistryPath, False)
                    If IsNothing(regKey) Then
                        Me.m_IsTrial = True
                        Me.m_IsUnlocked = False
                    Else
                        Dim storedKey As String = CStr(regKey.GetValue("KEY"))
                        If storedKey = "" Then
                            Me.m_IsTrial = True
                            Me.m_IsUnlocked = False
                        Else
                            ' The stored value decrypts to a date, and the unlock lasts 30 days
                            ' from it: a date of the 1st stops unlocking after the 31st. A date
                            ' later than now also relocks.
                            If DateTime.Now > Convert.ToDateTime(Me.DecryptKey(storedKey)).AddDays(30) Then
                                Me.m_IsUnlocked = False
                                Me.m_IsTrial = True
                            ElseIf DateTime.Now < Convert.ToDateTime(Me.DecryptKey(storedKey)) Then
                                Me.m_IsUnlocked = False
                                Me.m_IsTrial = True
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any exception, such as a missing resource, an undecryptable value or an unparseable
            ' date, falls back to trial and locked.
            Me.m_IsUnlocked = False
            Me.m_IsTrial = True
        Finally
            ' Releasing in Finally means an exception cannot leave the mutex held.
            m_mutex.ReleaseMutex()
        End Try



    End Sub

    ''' <summary>
    ''' Reads the embedded resource named with the assembly-name prefix into EncryptionKey; on any
    ''' failure EncryptionKey keeps the value it came in with.
    ''' </summary>
    Private Sub InitializeEncryptionKey(ByRef EncryptionKey As String, ByVal AssemblyReference As String)
        Try
            Dim assemblyName As String = Assembly.GetExecutingAssembly.GetName.Name.ToString
            Dim resourceStream As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(assemblyName + "." + AssemblyReference)
            Dim reader As New StreamReader(resourceStream)
            EncryptionKey = reader.ReadToEnd
            reader.Close()
        Catch ex As Exception
        End Try
    End Sub


    Friend ReadOnly Property IsDLLUnlocked() As Boolean
        Get
            Return Me.m_IsUnlocked
        End Get

    End Property

    ''' <summary>
    ''' Resets to trial-locked first, so a failed call also revokes an earlier unlock.
    ''' </summary>
    Friend Function ValidateUnlockKey(ByVal unlockKey As String) As Boolean
        Dim sha1 As New SHA1CryptoServiceProvider()
        Me.m_IsTrial = True
        Me.m_IsUnlocked = False
        Try

            If IsNothing(unlockKey) Then
                Return False
            End If

            unlockKey = unlockKey.Trim()
            If unlockKey = "" Then
                Return False
            End If

            ' A full key has the form text_hash, where hash is the Base64 SHA-1 of text plus the
            ' decoded HashAddition. Any other count of underscores skips straight to the registry
            ' check.
            Dim keyParts() As String = unlockKey.Split(New Char() {"_"c})

            If keyParts.Length = 2 Then
                If Convert.ToBase64String(sha1.ComputeHash(Encoding.UTF8.GetBytes(keyParts(0) + Encoding.ASCII.GetString(Convert.FromBase64String(Me.m_HashAddition))))) = keyParts(1) Then
                    Me.m_IsTrial = False
                    Me.m_IsUnlocked = True
                    ' Exit Try skips the registry fallback, keeping the full unlock.
                    Exit Try
                End If
            End If

            ' Fallback trial unlock: the encrypted registry date must be less than 30 days old;
            ' only this upper bound is checked here.
            Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Me.m_RegistryPath, False)
            If Not IsNothing(regKey) Then
                Dim storedKey As String = CStr(regKey.GetValue("KEY"))
                If Not storedKey = "" Then
                    If DateTime.Now < Convert.ToDateTime(Me.DecryptKey(storedKey)).AddDays(30) Then
                        Me.m_IsUnlocked = True
                        Me.m_IsTrial = True
                    End If
                End If
            End If

        Catch ex As Exception
            Me.m_IsTrial = True
            Me.m_IsUnlocked = False
        End Try
        Return Me.m_IsUnlocked
    End Function

    ''' <summary>
    ''' Loads the PR.xml key and RSA-decrypts the Base64 input with PKCS#1 v1.5 padding, returning
    ''' ASCII text.
    ''' </summary>
    Private Function DecryptKey(ByVal encryptedData As String) As String
        Dim rsa As New RSACryptoServiceProvider()
        Dim keyXml As String = Nothing
        InitializeEncryptionKey(keyXml, PrivateKeyResource)
        rsa.FromXmlString(keyXml)
        Return Encoding.ASCII.GetString(rsa.Decrypt(Convert.FromBase64String(encryptedData), False))
    End Function

    ''' <summary>
    ''' Mirror of DecryptKey: ASCII text is RSA-encrypted with the PU.xml key and returned as
    ''' Base64.
    ''' </summary>
    Private Function EncryptKey(ByVal Data As String) As String
        Dim rsa As New RSACryptoServiceProvider()
        Dim keyXml As String = Nothing
        InitializeEncryptionKey(keyXml, PublicKeyResource)
        rsa.FromXmlString(keyXml)
        Return Convert.ToBase64String(rsa.Encrypt(Encoding.ASCII.GetBytes(Data), False))
    End Function


End Class
