' An extender provider that gives each RadioButton on a form an ArrayIndex property and merges the
' separate Click events of those buttons into one Click event that carries the button's index.
' Assignments live in a Hashtable keyed by the button instance. Only buttons with an index other
' than -1 are stored, and only stored buttons have their Click handler attached. Reading an
' unstored button returns a new -1 entry without adding it, and lookups by index scan every stored
' entry.
Imports System.ComponentModel
Imports Microsoft.VisualBasic

''' <summary>
''' The designer links the provided ArrayIndex property to the GetArrayIndex and SetArrayIndex pair
''' by name.
''' </summary>
<ProvideProperty("ArrayIndex", GetType(System.Windows.Forms.RadioButton)), DefaultEvent("Click"), ToolboxBitmapAttribute(GetType(RadioButtonArrayProvider), "control_array.bmp")> _
Public Class RadioButtonArrayProvider
    Inherits System.ComponentModel.Component
    Implements IExtenderProvider


    Private Class IndexInfo
        Public ClientControl As RadioButton
        Public ArrayIndex As Integer

        Public Sub New(ByVal client_control As RadioButton)
            ClientControl = client_control
            ' -1 means the button has no index. IsDefault tests for it, and such entries are never
            ' kept in the table.
            ArrayIndex = -1
        End Sub

        Public Function IsDefault() As Boolean
            Return (ArrayIndex = -1)
        End Function
    End Class

    Private components As System.ComponentModel.IContainer

    Public Event Click(ByVal Index As Integer, ByVal sender As System.Windows.Forms.RadioButton)

    Private m_IndexInfo As New Hashtable()

    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()

        Container.Add(Me)
    End Sub

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If (disposing) Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region " Component Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

#End Region

    Public Function CanExtend(ByVal extendee As Object) As Boolean Implements IExtenderProvider.CanExtend
        Return (TypeOf extendee Is System.Windows.Forms.RadioButton)
    End Function

    <DefaultValue("-1"), Category("Data")> _
    Public Function GetArrayIndex(ByVal client_control As RadioButton) As Integer
        Return GetIndexInfo(client_control).ArrayIndex
    End Function

    Public Function GetButton(ByVal index As Integer) As RadioButton

        ' If several buttons share an index, the Hashtable enumeration order decides which one is
        ' returned. The result is Nothing when no button matches.
        For Each ii As IndexInfo In m_IndexInfo.Values
            If ii.ArrayIndex = index Then
                Return ii.ClientControl
            End If
        Next

        Return Nothing
    End Function

    Public Function GetButtonText(ByVal index As Integer) As String
        For Each ii As IndexInfo In m_IndexInfo.Values
            If ii.ArrayIndex = index Then
                Return ii.ClientControl.Text
            End If
        Next
        ' Returns an empty string, not Nothing, when no stored button has this index.
        Return ""
    End Function

    <Category("Data"), DefaultValue("-1")> _
    Public Sub SetArrayIndex(ByVal client_control As RadioButton, ByVal array_index As Integer)
        ' This is either the stored entry, which is changed in place, or a new entry that is not
        ' yet in the table.
        Dim new_info As IndexInfo = GetIndexInfo(client_control)
        new_info.ArrayIndex = array_index
        AddOrRemoveIfNecessary(client_control, new_info)
    End Sub

    <Category("Data")> _
    Public Sub RemoveArrayIndex(ByVal client_control As RadioButton)
        SetArrayIndex(client_control, -1)
    End Sub

    Private Sub Client_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' This handler is only attached to stored buttons, so the lookup finds the registered
        ' entry.
        Dim client_control As RadioButton = sender
        Dim ii As IndexInfo = GetIndexInfo(client_control)

        RaiseEvent Click(ii.ArrayIndex, sender)
    End Sub

    Private Function GetIndexInfo(ByVal client_control As RadioButton) As IndexInfo
        If (m_IndexInfo.Contains(client_control)) Then
            Return m_IndexInfo.Item(client_control)
        Else
            Return New IndexInfo(client_control)
        End If
    End Function

    Private Sub AddOrRemoveIfNecessary(ByVal client_control As RadioButton, ByVal index_info As IndexInfo)
        ' Acts only when the state changes. A -1 entry that is present is removed and unhooked,
        ' and a real index that is absent is added and hooked. This keeps one handler per stored
        ' button.
        If (index_info.IsDefault() <> Not m_IndexInfo.Contains(client_control)) Then
            If (index_info.IsDefault()) Then
                m_IndexInfo.Remove(client_control)
                RemoveHandler client_control.Click, AddressOf Me.Client_Click
            Else
                m_IndexInfo.Add(client_control, index_info)
                AddHandler client_control.Click, AddressOf Me.Client_Click
            End If
        End If
    End Sub

    Public Function Controls() As Microsoft.VisualBasic.Collection
        Dim col As New Microsoft.VisualBasic.Collection

        Dim ii As IndexInfo
        ' The order follows the Hashtable enumeration, not the array index.
        For Each ii In m_IndexInfo.Values
            col.Add(ii.ClientControl)
        Next

        Return col
    End Function
End Class
