Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' These fields belong to the module, so language and strings are shared by every Container in
''' the process. Changing them on one instance changes them for all.
''' </summary>
Module Definitions
  Friend fsLanguage As String
  Friend foStrings As GARTENIA.Strings = _
         New GARTENIA.Strings("GARTENIA.Tacho.Digital.Strings.xml")
  Friend mscRegestryLM As String = _
     "HKEY_LOCAL_MACHINE\SOFTWARE\GARTENIA\Tachograph"

  ' AllowRead2Gen
  ' --------------
  Friend Function AllowRead2Gen() As Boolean
    Dim bAllow As Boolean

    bAllow = True
    ' Reading stays allowed unless Read2Gen converts to 0. A missing value yields the default 1,
    ' but a missing key makes GetValue return Nothing, which CInt turns into 0. A value that
    ' cannot be converted, or a registry error, is caught and leaves reading allowed.
    Try
      If CInt(Registry.GetValue(mscRegestryLM, _
                                "Read2Gen", 1)) = 0 Then
        bAllow = False
      End If
    Catch ex As Exception

    End Try

    Return bAllow
  End Function

End Module

' Class: Digital
' ------
Public Class Digital
  Inherits GARTENIA.Tacho.Container

  ' Digital Sub New
  ' ------- --------
  Public Sub New()
    MyBase.New
  End Sub

End Class

' CONTAINER
' ---------
Public Class Container
  ''' <summary>
  ''' A 24-byte key and a 16-byte IV are handed to AESDecrypt for every wrapped layer that
  ''' SetBuffer strips.
  ''' </summary>
  Private myKey As Byte() = _
{&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
 &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

  Private myIV As Byte() = _
{&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
 &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
  Private myBuffer As Byte() = Nothing
  Private meStatus As Enumerations.Status = Enumerations.Status.Unknown
  Private moGARTENIACrypt As GARTENIACrypt = Nothing
  Private moGARTENIAInfo As GARTENIAInfo = Nothing
  Private moCard As Card = Nothing
  Private moVU As VU = Nothing
  ''' <summary>
  ''' Stays 1 unless Expand recognises a second-generation vehicle unit; card buffers leave it
  ''' unchanged.
  ''' </summary>
  Private mbyGeneration As Byte = 1

  ' Container Sub New
  ' --------- -------
  Public Sub New()
    ' Every constructor writes the shared language, so creating a Container resets it for all
    ' instances.
    meStatus = Enumerations.Status.Unknown
    Me.Language = "DE"
  End Sub

  ' Container Sub New
  ' --------- -------
  Public Sub New(ByVal Buffer As Byte())
    SetBuffer(Buffer)
    Me.Language = "DE"
  End Sub

  ' Container Sub New
  ' --------- -------
  Public Sub New(ByVal Language As String)
    meStatus = Enumerations.Status.Unknown
    Me.Language = Language
  End Sub

  ' Container Sub New
  ' --------- -------
  Public Sub New(ByVal Buffer As Byte(), ByVal Language As String)
    SetBuffer(Buffer)
    Me.Language = Language
  End Sub

  ' Container Buffer
  ' --------- ------
  Public Property Buffer() As Byte()
    Get
      Return myBuffer
    End Get
    Set(ByVal Value As Byte())
      SetBuffer(Value)
    End Set
  End Property

  ' Container Language
  ' --------- --------
  Public Property Language() As String
    Get
      Return fsLanguage
    End Get
    Set(ByVal Value As String)
      ' The value goes through Strings first, and fsLanguage then takes back what Strings holds,
      ' so both stay in step.
      foStrings.Language = Value
      fsLanguage = foStrings.Language
    End Set
  End Property

  ' Container StringsFileName
  ' --------- --------------
  Public Property StringsFileName() As String
    Get
      Return foStrings.FileName
    End Get
    Set(ByVal Value As String)
      ' Replaces the shared Strings object for all instances, loading the new file with the
      ' current language.
      foStrings = New GARTENIA.Strings(Value, fsLanguage)
    End Set
  End Property

  ' Container Status
  ' --------- ------
  Public ReadOnly Property Status() As Enumerations.Status
    Get
      Return meStatus
    End Get
  End Property

  ' Container SetBuffer
  ' --------- ----------
  Private Sub SetBuffer(ByVal Buffer As Byte())
    ' Returns before assigning, so the previous buffer and any parsed objects remain in place.
    If Buffer Is Nothing Then
      meStatus = Enumerations.Status.ErrorInitial
      Exit Sub
    End If
    moCard = Nothing
    moVU = Nothing
    moGARTENIACrypt = Nothing
    moGARTENIAInfo = Nothing
    If Buffer.Length > 0 Then
      myBuffer = Buffer
      ' Buffers of 8 bytes or fewer are rejected, since the marker tests read indexes 0 to 5.
      If Buffer.Length > 8 Then
        ' Each pass strips one encrypted wrapper, and the loop repeats because the decrypted
        ' result may be wrapped again. Only the GARTENIACrypt from the last pass is kept.
        While myBuffer(0) = &H0 And myBuffer(4) = &H76 And _
              myBuffer(5) = &H0
          Dim liLenght As Int32 = _
                            ByteConverter.ToInt32 _
                                    (ByteConverter.SubArray _
                                      (myBuffer, 0, 4))
          ' The header is fixed at 8 bytes: the length read from the first four bytes is
          ' replaced by 4, so the crypt block is always bytes 4 to 7. Example: from 1000 bytes,
          ' the 992 bytes from offset 8 are decrypted.
          liLenght = 4
          moGARTENIACrypt = New GARTENIACrypt
          moGARTENIACrypt.Buffer = ByteConverter.SubArray _
                               (myBuffer, 4, liLenght)
          liLenght = liLenght + 4
          Dim liToLenght As Int32 = myBuffer.Length - liLenght
          myBuffer = ByteConverter.SubArray _
                     (myBuffer, liLenght, liToLenght)
          myBuffer = ByteConverter.AESDecrypt _
                     (myBuffer, myKey, myIV)
        End While

        ' In the info layer, the first four bytes give its length L, the block sits at offset 4,
        ' and the payload starts at 4 + L. Example: L = 200 in 1000 bytes leaves 796 payload
        ' bytes from offset 204.
        If myBuffer(0) = &H0 And myBuffer(4) = &H76 And _
           myBuffer(5) = &HFF Then
          Dim liLenght As Int32 = _
                            ByteConverter.ToInt32 _
                                    (ByteConverter.SubArray _
                                      (myBuffer, 0, 4))
          ' A negative length, or one that runs past the buffer, rejects the whole input instead
          ' of cutting a partial block.
          If liLenght < 0 OrElse liLenght > myBuffer.Length - 4 Then
            meStatus = Enumerations.Status.ErrorInitial
            Exit Sub
          End If
          moGARTENIAInfo = New GARTENIAInfo
          moGARTENIAInfo.Buffer = ByteConverter.SubArray _
                              (myBuffer, 4, liLenght)
          liLenght = liLenght + 4
          Dim liToLenght As Int32 = myBuffer.Length - liLenght
          myBuffer = ByteConverter.SubArray _
                     (myBuffer, liLenght, liToLenght)
        End If
        ' An info block that fills the whole buffer leaves no payload, and that counts as an
        ' error.
        If myBuffer.Length > 0 Then
          meStatus = Enumerations.Status.Initialized
        Else
          meStatus = Enumerations.Status.ErrorInitial
        End If
      Else
        meStatus = Enumerations.Status.ErrorInitial
      End If
    Else
      meStatus = Enumerations.Status.ErrorInitial
    End If
  End Sub

  ''' <summary>
  ''' Expand overwrites this for vehicle units, so a value set beforehand does not survive reading
  ''' a VU buffer.
  ''' </summary>
  Public Property Generation() As Byte
    Get
      Return mbyGeneration
    End Get
    Set(ByVal Value As Byte)
      mbyGeneration = Value
    End Set
  End Property

  ' Container Expand
  ' --------- ------
  Private Sub Expand()
    Dim bAllowRead2Gen As Boolean = True
    ' Order matters: the raw card test on bytes 0, 1 and 3 runs first, so a card file is read as
    ' a card even if bytes 4 and 5 match a vehicle-unit marker.
    If meStatus = Enumerations.Status.Initialized Then
      ' The registry is read once per buffer, since later calls find the status already
      ' Expandet.
      bAllowRead2Gen = AllowRead2Gen()
      ' Fahrerkarte
      If ((myBuffer(0) = &H0 And myBuffer(1) = &H2 And _
           myBuffer(3) = &H0) Or _
          (myBuffer(0) = &H5 And myBuffer(1) = &H1 And _
           myBuffer(3) = &H0) Or _
          (myBuffer(0) = &HC1 And myBuffer(1) = &H0 And _
           myBuffer(3) = &H0)) Then
        ' A raw card file is passed whole, without stripping any prefix.
        moCard = New Card(myBuffer)
        meStatus = Enumerations.Status.Expandet
        Exit Sub
      End If
      If myBuffer(4) = &H76 And _
         (myBuffer(5) = &H6 Or  myBuffer(5) = &H26) Then
        ' Strips a 6-byte prefix before the card data; the next branch strips a 2-byte prefix.
        moCard = New Card(ByteConverter.SubArray( _
                          myBuffer, 6, myBuffer.Length - 6))
        meStatus = Enumerations.Status.Expandet
        Exit Sub
      End If
      If myBuffer(0) = &H76 And _
         (myBuffer(1) = &H6 Or myBuffer(1) = &H26) Then
        moCard = New Card()
        moCard.Buffer = ByteConverter.SubArray(myBuffer, _
                                               2, myBuffer.Length - 2)
        meStatus = Enumerations.Status.Expandet
        Exit Sub
      End If

      ' fahrzeugeinheit 1. Gen
      If myBuffer(4) = &H76 And (myBuffer(5) = &H1 Or myBuffer(5) = &H2 Or _
                                 myBuffer(5) = &H3 Or myBuffer(5) = &H4 Or _
                                 myBuffer(5) = &H5 Or myBuffer(5) = &H11 Or _
                                 myBuffer(5) = &H12 Or myBuffer(5) = &H13 Or _
                                 myBuffer(5) = &H14) Then
        ' Unlike the card branches, the vehicle unit receives the whole buffer, prefix included.
        moVU = New VU
        moVU.Generation2 = False
        mbyGeneration = 1
        moVU.Buffer = myBuffer
        meStatus = Enumerations.Status.Expandet
        Exit Sub
      End If

      ' With Read2Gen disabled, these markers fall through to the remaining tests and end in
      ' ErrorUnknownFormat unless one of them matches.
      If myBuffer(4) = &H76 And bAllowRead2Gen And (myBuffer(5) = &H21 Or myBuffer(5) = &H22 Or _
                                myBuffer(5) = &H23 Or myBuffer(5) = &H24 Or _
                                myBuffer(5) = &H25) Then
        moVU = New VU
        moVU.Generation2 = True
        mbyGeneration = 2
        moVU.Buffer = myBuffer
        meStatus = Enumerations.Status.Expandet
        Exit Sub
      End If

      If myBuffer(0) = &H76 And (myBuffer(1) = &H1 Or myBuffer(1) = &H2 Or _
                                 myBuffer(1) = &H3 Or myBuffer(1) = &H4 Or _
                                 myBuffer(1) = &H5 Or myBuffer(1) = &H11 Or _
                                 myBuffer(1) = &H12 Or myBuffer(1) = &H13 Or _
                                 myBuffer(1) = &H14) Then
        moVU = New VU
        moVU.Generation2 = False
        mbyGeneration = 1
        moVU.Buffer = myBuffer
        meStatus = Enumerations.Status.Expandet
        Exit Sub
      End If

      If myBuffer(0) = &H76 And bAllowRead2Gen And (myBuffer(1) = &H21 Or myBuffer(1) = &H22 Or _
                                myBuffer(1) = &H23 Or myBuffer(1) = &H24 Or _
                                myBuffer(1) = &H25) Then
        moVU = New VU
        moVU.Generation2 = True
        mbyGeneration = 2
        moVU.Buffer = myBuffer
        meStatus = Enumerations.Status.Expandet
        Exit Sub
      End If

      ' Reached only when no card or vehicle-unit marker matched.
      meStatus = Enumerations.Status.ErrorUnknownFormat
    End If
  End Sub

  ' Container GARTENIACrypt
  ' --------- ---------
  Public ReadOnly Property GARTENIACrypt() As GARTENIACrypt
    Get
      ' Set only while SetBuffer strips the matching layer, and readable without Expand. Returns
      ' Nothing when no such layer was found.
      Return moGARTENIACrypt
    End Get
  End Property

  ' Container GARTENIAInfo
  ' --------- --------
  Public ReadOnly Property GARTENIAInfo() As GARTENIAInfo
    Get
      Return moGARTENIAInfo
    End Get
  End Property

  ' Container Card
  ' --------- ----------
  Public ReadOnly Property Card() As Card
    Get
      ' Returns Nothing when the buffer holds a vehicle unit or an unknown format.
      Expand()
      Return moCard
    End Get
  End Property

  ' Container VU
  ' --------- --
  Public ReadOnly Property VU() As VU
    Get
      Expand()
      Return moVU
    End Get
  End Property

  ' Container ReadContainer
  ' --------- -------------
  Public Function ReadContainer(ByVal Filename As String) As Byte()
    ' Any failure, such as a missing file or a file too large for Integer, returns Nothing.
    ' Passing that result to Buffer gives ErrorInitial.
    Try
      Dim loStream As New FileStream _
          (Filename, FileMode.Open, _
           FileAccess.Read, _
           FileShare.Read)
      Dim data As Byte() = New Byte(CInt(loStream.Length) - 1) {}
      loStream.Read(data, 0, CType(loStream.Length, Integer))
      loStream.Close()
      Return data
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

End Class

' CLASS: GARTENIAInfo
' ----   --------
Public Class GARTENIAInfo
  ''' <summary>
  ''' The first 2 bytes of the info block stay plain; the rest is decrypted with this class's own
  ''' key and IV.
  ''' </summary>
  Private myKey As Byte() = _
{&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
 &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
 &H0, &H0, &H0}
  Private myIV As Byte() = _
{&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
 &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
  Private myBuffer As Byte()
  Private meStatus As Enumerations.Status
  Private miVersion As Integer
  Private miSecurityLevel As Integer
  Private moCompanyPassword As Name
  Private miFuel As Integer
  Private moTaNICID As Name
  Private moLocation As Address
  Private moDownload As GARTENIADownload
  Private msHardwareSerial As String
  Private msSoftwareSerial As String
  Private msIMEI As String

  ' GARTENIAInfo Sub New
  ' -------- --------
  Public Sub New()
    myBuffer = Nothing
    meStatus = Enumerations.Status.Unknown
  End Sub

  ' GARTENIAInfo Sub New
  ' -------- --------
  Public Sub New(ByVal Buffer As Byte())
    SetBuffer(Buffer)
  End Sub

  ' GARTENIAInfo Buffer
  ' -------- ------
  Public Overloads Property Buffer() As Byte()
    Get
      Return myBuffer
    End Get
    Set(ByVal Value As Byte())
      SetBuffer(Value)
    End Set
  End Property

  ' GARTENIAInfo Status
  ' -------- ------
  Public ReadOnly Property Status() As Enumerations.Status
    Get
      Return meStatus
    End Get
  End Property

  ' GARTENIAInfo SetBuffer
  ' -------- ----------
  Private Sub SetBuffer(ByVal Buffer As Byte())
    ' Buffer must not be Nothing, since .Length would throw.
    If Buffer.Length > 0 Then
      Dim myExpandBuffer As Byte()
      myExpandBuffer = _
        ByteConverter.AESDecrypt _
          (ByteConverter.SubArray(Buffer, 2, Buffer.Length - 2), _
           myKey, myIV)
      ' Rebuilds the buffer as the 2 plain bytes followed by the decrypted bytes, so the offsets
      ' in Expand count from the start of the block.
      Array.Resize(myBuffer, myExpandBuffer.Length + 2)
      Array.Copy(Buffer, myBuffer, 2)
      Array.Copy(myExpandBuffer, 0, myBuffer, 2, myExpandBuffer.Length)
      meStatus = Enumerations.Status.Initialized
    Else
      myBuffer = Nothing
      meStatus = Enumerations.Status.ErrorInitial
    End If
  End Sub

  ' GARTENIAInfo Expand
  ' -------- ------
  Private Sub Expand()
    Dim liPos As Integer
    Dim liLenght As Integer

    If meStatus = Enumerations.Status.Initialized Then
      Try
        ' Layout: version is 2 bytes at offset 2, security level 1 byte at 4, company password
        ' 36 bytes at 5. Version-dependent fields follow from offset 41.
        liPos = 2
        miVersion = ByteConverter.ToInt32 _
                    (ByteConverter.SubArray(myBuffer, liPos, 2))
        liPos = liPos + 2
        miSecurityLevel = ByteConverter.ToInt32 _
                          (ByteConverter.SubArray(myBuffer, liPos, 1))
        liPos = liPos + 1
        moCompanyPassword = New Name()
        moCompanyPassword.Buffer = _
           ByteConverter.SubArray(myBuffer, liPos, 36)
        liPos = liPos + 36
        ' Fuel is present from version 2. Location sits at 45 only in version 2. From version 3,
        ' TaNICID is at 45 and location at 81, ending at 117.
        If miVersion > 1 Then
          miFuel = ByteConverter.ToInt32 _
                   (ByteConverter.SubArray(myBuffer, liPos, 4))
          liPos = liPos + 4
        End If
        If miVersion = 2 Then
          moLocation = New Address()
          moLocation.Buffer = _
             ByteConverter.SubArray(myBuffer, liPos, 36)
          liPos = liPos + 36
        End If
        If miVersion > 2 Then
          moTaNICID = New Name()
          moTaNICID.Buffer = _
             ByteConverter.SubArray(myBuffer, liPos, 36)
          liPos = liPos + 36
          moLocation = New Address()
          moLocation.Buffer = _
             ByteConverter.SubArray(myBuffer, liPos, 36)
          liPos = liPos + 36
        End If
        ' Version 4 needs 117 + 112 = 229 bytes. A 228-byte buffer gets one zero byte appended
        ' (ReDim upper bound 228) so that the download read fits.
        If miVersion = 4 AndAlso myBuffer.Length = 228 Then
          ReDim Preserve myBuffer(228)
        End If
        If miVersion > 3 Then
          moDownload = New GARTENIADownload()
          moDownload.Buffer = ByteConverter.SubArray(myBuffer, liPos, 112)
          liPos = liPos + 112
        End If
        ' Version 6 has an 8-byte hardware serial followed by a length-prefixed software serial.
        ' Later versions prefix both with one length byte.
        If miVersion = 6 Then
          msHardwareSerial = ByteConverter.ToString _
                             (ByteConverter.SubArray(myBuffer, liPos, 8))
          liPos = liPos + 8
          liLenght = ByteConverter.ToInt32 _
                     (ByteConverter.SubArray(myBuffer, liPos, 1))
          liPos = liPos + 1
          ' A length byte of 0 leaves the serial Nothing.
          If liLenght > 0 Then
            msSoftwareSerial = ByteConverter.ToString _
                               (ByteConverter.SubArray(myBuffer, liPos, liLenght))
            liPos = liPos + liLenght
          End If
        End If
        If miVersion > 6 Then
          liLenght = ByteConverter.ToInt32 _
                     (ByteConverter.SubArray(myBuffer, liPos, 1))
          liPos = liPos + 1
          If liLenght > 0 Then
            msHardwareSerial = ByteConverter.ToString _
                               (ByteConverter.SubArray(myBuffer, liPos, liLenght))
            liPos = liPos + liLenght
          End If
          liLenght = ByteConverter.ToInt32 _
                     (ByteConverter.SubArray(myBuffer, liPos, 1))
          liPos = liPos + 1
          If liLenght > 0 Then
            msSoftwareSerial = ByteConverter.ToString _
                               (ByteConverter.SubArray(myBuffer, liPos, liLenght))
            liPos = liPos + liLenght
          End If
        End If
        ' The IMEI is read only from version 8, as one more length-prefixed string.
        If miVersion > 7 Then
          liLenght = ByteConverter.ToInt32 _
                     (ByteConverter.SubArray(myBuffer, liPos, 1))
          liPos = liPos + 1
          If liLenght > 0 Then
            msIMEI = ByteConverter.ToString _
                               (ByteConverter.SubArray(myBuffer, liPos, liLenght))
            liPos = liPos + liLenght
          End If
        End If
      Catch ex As Exception

      End Try
      ' Also reached after a caught read error: fields parsed before the failure keep their
      ' values, and later ones stay at their defaults.
      meStatus = Enumerations.Status.Expandet
    End If
  End Sub

  ' GARTENIAInfo Version
  ' -------- -------
  Public ReadOnly Property Version() As Integer
    Get
      Expand()
      ' Returns 0 only when the buffer was empty. A truncated block still reports any version it
      ' managed to read.
      If meStatus = Enumerations.Status.Expandet Then
        Return miVersion
      Else
        Return 0
      End If
    End Get
  End Property

  ' GARTENIAInfo SecurityLevel
  ' -------- -------------
  Public ReadOnly Property SecurityLevel() As Integer
    Get
      Expand()
      Return miSecurityLevel
    End Get
  End Property

  ' GARTENIAInfo CompanyPassword
  ' -------- ---------------
  Public ReadOnly Property CompanyPassword() As Name
    Get
      Expand()
      Return moCompanyPassword
    End Get
  End Property

  ' GARTENIAInfo Fuel
  ' -------- ----
  Public ReadOnly Property Fuel() As Integer
    Get
      Expand()
      Return miFuel
    End Get
  End Property

  Public ReadOnly Property TaNICID() As Name
    Get
      Expand()
      Return moTaNICID
    End Get
  End Property

  ' GARTENIAInfo Location
  ' -------- --------
  Public ReadOnly Property Location() As Address
    Get
      Expand()
      Return moLocation
    End Get
  End Property

  ' GARTENIAInfo Download
  ' -------- --------
  Public ReadOnly Property Download() As GARTENIADownload
    Get
      Expand()
      Return moDownload
    End Get
  End Property

  ' GARTENIAInfo HardwareSerial
  ' -------- --------------
  Public ReadOnly Property HardwareSerial() As String
    Get
      Expand()
      Return msHardwareSerial
    End Get
  End Property

  ' GARTENIAInfo SoftwareSerial
  ' -------- --------------
  Public ReadOnly Property SoftwareSerial() As String
    Get
      Expand()
      Return msSoftwareSerial
    End Get
  End Property

  ' GARTENIAInfo IMEI
  ' -------- ----
  Public ReadOnly Property IMEI() As String
    Get
      Expand()
      Return msIMEI
    End Get
  End Property

End Class

' CLASS: GARTENIADownload
' ----   ------------
Public Class GARTENIADownload
  ''' <summary>
  ''' Holds 112 bytes: holder name 72 at offset 0, address 36 at 72, time 4 at 108.
  ''' </summary>
  Private myBuffer As Byte()
  Private meStatus As Enumerations.Status
  Private moWho As HolderName
  Private moWhere As Address
  Private moWhen As TimeReal

  ' GARTENIADownload Sub New
  ' ------------ ---------
  Public Sub New()
    myBuffer = Nothing
    meStatus = Enumerations.Status.Unknown
  End Sub

  ' GARTENIADownload Sub New
  ' ------------ ---------
  Public Sub New(ByVal Buffer As Byte())
    SetBuffer(Buffer)
  End Sub

  ' GARTENIADownload Buffer
  ' ------------ ------
  Public Property Buffer() As Byte()
    Get
      Return myBuffer
    End Get
    Set(ByVal Value As Byte())
      SetBuffer(Value)
    End Set
  End Property

  ' GARTENIADownload Status
  ' ------------ ------
  Public ReadOnly Property Status() As Enumerations.Status
    Get
      Return meStatus
    End Get
  End Property

  ' GARTENIADownload SetBuffer
  ' ------------ ---------
  Private Sub SetBuffer(ByVal Buffer As Byte())
    ' Any other length gives ErrorInitial, and all three properties then return Nothing.
    If Buffer.Length = 112 Then
      myBuffer = Buffer
      meStatus = Enumerations.Status.Initialized
    Else
      myBuffer = Nothing
      meStatus = Enumerations.Status.ErrorInitial
    End If
    moWho = Nothing
    moWhere = Nothing
    moWhen = Nothing
  End Sub

  ' GARTENIADownload Expand
  ' ------------ ------
  Private Sub Expand()
    If meStatus = Enumerations.Status.Initialized Then
      moWho = New HolderName()
      moWho.Buffer = ByteConverter.SubArray(myBuffer, 0, 72)
      moWhere = New Address()
      moWhere.Buffer = ByteConverter.SubArray(myBuffer, 72, 36)
      moWhen = New TimeReal()
      moWhen.Buffer = ByteConverter.SubArray(myBuffer, 108, 4)
      meStatus = Enumerations.Status.Expandet
    End If
  End Sub

  ' GARTENIADownload Who
  ' ------------ ---
  Public ReadOnly Property Who() As HolderName
    Get
      Expand()
      Return moWho
    End Get
  End Property

  ' GARTENIADownload Where
  ' ------------ -----
  Public ReadOnly Property Where() As Address
    Get
      Expand()
      Return moWhere
    End Get
  End Property

  ' GARTENIADownload When
  ' ------------ ----
  Public ReadOnly Property [When]() As TimeReal
    Get
      Expand()
      Return moWhen
    End Get
  End Property

End Class
