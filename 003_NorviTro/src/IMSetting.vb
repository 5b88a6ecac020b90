' Holds one named setting as raw bytes. A name starting with "V:" marks a value serialized with
' PacketUtil's variant encoding, while other names hold plain byte arrays. Assigning Value goes
' through EnviarAlServer, which stores the bytes and, unless the parent is Unconnected, sends them
' to the server with command 100. Name hides the "V:" prefix, but Remove uses the full stored
' name.
Option Explicit
Option Strict

Imports SolmeVik

<ComClass(), Runtime.InteropServices.ComVisible(True), Runtime.InteropServices.ProgId("IMSetting_NET.IMSetting")> Public Class IMSetting
  Private iParent As IMApp
  Private iName As String
  Private iData() As Byte

  Friend Function GetData() As Byte()
    ' Returns a copy, so callers cannot change the stored bytes.
    Return CType(iData.Clone, Byte())
  End Function

  Public ReadOnly Property ParentApp() As IMApp
    Get
      ParentApp = iParent
    End Get
  End Property

  Friend WriteOnly Property Parent() As IMApp
    Set(ByVal Value As IMApp)
      iParent = Value
    End Set
  End Property
  Public ReadOnly Property Name() As String
    Get
      ' "V:COLOR" is reported as "COLOR".
      If Left(iName, 2) = "V:" Then
        Name = Mid(iName, 3)
      Else
        Name = iName
      End If
    End Get
  End Property
  Friend Sub SetName(ByVal szName As String)
    iName = szName
  End Sub
  ''' <summary>
  ''' Variant settings are serialized into at most 4001 bytes and sent under a 10-character name
  ''' ("V:" plus 8). Byte arrays are copied and sent under 8 characters. Any other value on a
  ''' non-"V:" setting is ignored: nothing is stored or sent.
  ''' </summary>
  Friend Sub EnviarAlServer(ByVal Value As Object)
    Dim olen As Short
    Dim outBA() As Byte
    Dim Name As String
    If iData Is Nothing Then
      ReDim iData(400)
    End If
    If Left(iName, 2) = "V:" Then
      ReDim Preserve iData(4000)

      With New PacketUtil(iData)
        .addVariant(Value)
        ReDim Preserve iData(.getCursor - 1)
      End With
      Name = Left(iName, 10)
    ElseIf VarType(Value) = (VariantType.Array Or VariantType.Byte) Then
      ' Keeps a copy, so later changes to the caller's array do not reach the stored bytes.
      iData = CType(CType(Value, Byte()).Clone, Byte())
      Name = Left(iName, 8)
    Else
      Exit Sub
    End If
    ' CShort raises an overflow error for arrays longer than 32767 bytes.
    olen = CShort(UBound(iData) + 1)
    ' When the parent is Unconnected, the new bytes stay stored locally but are not sent.
    If Not iParent.Unconnected Then
      If olen > 0 Then
        ' Sized as the data length plus the name length plus 3 bytes.
        ReDim outBA(olen + Len(Name) + 2)
        With New PacketUtil(outBA)
          .addString(Name)
          .addInt(olen)
          .addBA(iData)
        End With
        iParent.CmdSend(100, outBA, -1)
      End If
    End If
  End Sub
  Public Property Value() As Object
    Get
      ' Variant settings are decoded from the bytes; plain ones return a copy of the array.
      With New PacketUtil(iData)
        If Left(iName, 2) = "V:" Then
          Value = .getVariant()
        Else
          Value = iData.Clone()
        End If
      End With
    End Get
    Set(ByVal Value As Object)
      EnviarAlServer(Value)
    End Set
  End Property

  Friend Sub InitSetting(ByVal Name As String, ByRef Data() As Byte)
    iName = Name
    iData = CType(Data.Clone, Byte())
  End Sub
  Friend Sub InitSetting(ByVal name As String, ByVal data As Object)
    ' aca guardo la data como variant
    iName = name
    ' Starts with 4001 bytes, as EnviarAlServer does, and is trimmed to the serialized length.
    ReDim iData(4000)
    With New PacketUtil(iData)
      .addVariant(data)
      ReDim Preserve iData(.getCursor - 1)
    End With
  End Sub

  Public Sub Remove()
    ' Passes the full stored name, prefix included, which is the exact key IMSettings.Remove
    ' requires.
    iParent.Settings.Remove(iName)
  End Sub
  Public Overrides Function [ToString]() As String
    Return Name
  End Function

  Public Sub New()
    MyBase.New()
  End Sub
End Class
