' Keeps the settings in a dictionary whose keys are uppercased names cut to 8 characters, with
' "V:" in front for variant-encoded values. Lookups try the plain key first and then the "V:"
' form. Add serializes a value, stores it through Load and pushes it to the server; AddInternal
' reuses an existing entry and assigns through IMSetting.Value. Remove sends command 101 with the
' shortened name.
Option Explicit
Option Strict

Imports System.Collections.Generic
Imports SolmeVik

<Runtime.InteropServices.ComVisible(True), ComClass(), Runtime.InteropServices.ProgId("IMSettings_NET.IMSettings")> Public Class IMSettings
  Private iParent As IMApp

  Private iSettings As New Dictionary(Of String, IMSetting)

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
  Public ReadOnly Property Count() As Integer
    Get
      Count = iSettings.Count
    End Get
  End Property
  Public Overridable Function GetEnumerator() As System.Collections.IEnumerator
    GetEnumerator = iSettings.Values.GetEnumerator
  End Function
  Public Sub New()
    MyBase.New()
  End Sub
  ''' <summary>
  ''' Uses Name exactly as given, with no uppercasing or truncation, and replaces any existing entry
  ''' with a new object.
  ''' </summary>
  Friend Sub Load(ByVal Name As String, ByRef Data() As Byte)
    Dim sett As New IMSetting
    With sett
      .Parent = iParent
      .InitSetting(Name, Data)
      If Not iSettings.ContainsKey(Name) Then
        iSettings.Add(Name, sett)
      Else
        iSettings.Item(Name) = sett
      End If
    End With
  End Sub
  Default Public ReadOnly Property iItem(ByVal name As String) As IMSetting
    Get
      Return Item(name)
    End Get
  End Property
  Public Function Item(ByVal Name As String) As IMSetting
    Dim key As String
    ' "colorScheme" becomes "COLORSCH"; the plain key is tried before "V:COLORSCH", so the plain
    ' entry wins when both exist, and Nothing is returned when neither does.
    key = UCase(Left(Name, 8))
    Item = Nothing
    If iSettings.ContainsKey(key) Then
      Item = iSettings.Item(key)
    ElseIf iSettings.ContainsKey("V:" + key) Then
      Item = iSettings.Item("V:" + key)
    Else

    End If
  End Function
  ''' <summary>
  ''' Uses the same key rules as Item.
  ''' </summary>
  Friend Function Exists(ByVal Name As String) As Boolean
    Dim namei As String
    namei = Left(Name, 8)
    Exists = iSettings.ContainsKey(UCase(namei))
    If Exists = False Then
      Exists = iSettings.ContainsKey("V:" + UCase(namei))
    End If
  End Function
  Friend Sub Remove(ByVal Name As String)
    Dim outBA() As Byte
    Dim pu As PacketUtil
    Dim namei As String
    If Left(Name, 2) = "V:" Then
      namei = Left(Name, 10)
    Else
      namei = Left(Name, 8)
    End If

    ' Unlike Item, the dictionary lookup needs the exact stored key; an unknown name changes
    ' nothing and sends nothing.
    If iSettings.ContainsKey(Name) Then
      iSettings.Remove(Name)

      ' The packet name is cut to 10 characters for "V:" keys and to 8 otherwise.
      ReDim outBA(Len(namei))
      pu = New PacketUtil(outBA)
      pu.addString(namei)
      iParent.CmdSend(101, outBA, -1)

    End If

  End Sub
  Public Function Add(ByVal Name As String, ByVal Value As Object) As IMSetting
    Dim nome As String
    Dim data() As Byte
    ' "MyColorSetting" is stored as "V:MYCOLORS".
    nome = "V:" + UCase(Left(Name, 8))

    ReDim data(4000)
    Dim pu As New PacketUtil(data)
    pu.addVariant(Value)
    ReDim Preserve data(pu.getCursor - 1)
    Me.Load(nome, data)
    ' EnviarAlServer serializes the value again and sends it, and the stored instance is returned.
    iSettings.Item(nome).EnviarAlServer(Value)
    Return iSettings.Item(nome)
  End Function

  Friend Function AddInternal(ByVal Name As String, ByVal Value As Object) As IMSetting
    Dim namei As String
    namei = UCase(Left(Name, 8))
    Dim sett As IMSetting
    sett = Item(namei)

    ' A new entry gets the plain name, with no "V:" prefix, so its Value setter stores only byte
    ' arrays.
    If sett Is Nothing Then
      sett = New IMSetting
      sett.Parent = iParent
      sett.SetName(namei)
      iSettings.Add(namei, sett)
    End If
    AddInternal = sett

    If VarType(Value) = VariantType.Object Then
      sett.Value = (Value)
    Else
      sett.Value = Value
    End If

  End Function
End Class
