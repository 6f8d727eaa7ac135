' Builds menu captions with a keyboard access key by putting an ampersand before the first
' character of a name that no earlier caption has claimed. MenuNameCollection is the pool of 36
' candidate keys, A to Z then 0 to 9, each with a Used flag. MenuTextCollection owns one pool and
' records each name with its caption. Each Add marks at most one key, so the captions depend on
' the order in which names are added.
Option Strict Off
Option Explicit On 
Public Class MenuNameItem

    Private P_Character As String
    Private P_Used As Boolean = False

    Public Sub New(ByVal pChar As String, ByVal pUsed As Boolean)
        P_Character = pChar
        P_Used = pUsed
    End Sub

    Public Property Character() As String
        Get
            Return P_Character
        End Get
        Set(ByVal Value As String)
            P_Character = Value
        End Set
    End Property

    Public Property Used() As Boolean
        Get
            Return P_Used
        End Get
        Set(ByVal Value As Boolean)
            P_Used = Value
        End Set
    End Property
End Class

Public Class MenuNameCollection
    Inherits CollectionBase

    ''' <summary>
    ''' Fills the pool in a fixed order, all unused: Chr(65) to Chr(90) gives A to Z, then the
    ''' digits 0 to 9.
    ''' </summary>
    Public Sub New()
        Dim i As Integer
        Dim item As MenuNameItem
        For i = 0 To 25
            item = New MenuNameItem(Chr(65 + i), False)
            Me.Add(item)
        Next
        For i = 0 To 9
            item = New MenuNameItem((i).ToString, False)
            Me.Add(item)
        Next
    End Sub
    Public Sub Add(ByVal Item As MenuNameItem)
        List.Add(Item)
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As MenuNameItem
        Get
            Return CType(List.Item(Index), MenuNameItem)
        End Get
    End Property

    ''' <summary>
    ''' Matches case-insensitively, so "e" finds the item for "E". A character outside the pool,
    ''' such as a space, falls through the loop and yields Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Character As String) As MenuNameItem
        Get
            Dim menuNameItem As MenuNameItem
            For Each menuNameItem In List
                If menuNameItem.Character.ToUpper = Character.ToUpper Then Return menuNameItem
            Next
        End Get
    End Property

    Public ReadOnly Property AllUsed() As Boolean
        Get
            'Return False if at least one item is not used
            Dim menunameitem As MenuNameItem

            For Each menunameitem In Me.List
                If Not menunameitem.Used Then Return False
            Next
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Resets every flag but keeps the items, so the pool still holds its 36 keys.
    ''' </summary>
    Public Sub ClearList()
        Dim menunameitem As MenuNameItem
        For Each menunameitem In Me.List
            menunameitem.Used = False
        Next
    End Sub
End Class
Public Class MenuTextItem
    Private _MenuText As String
    Private _GenerateName As String


    Public Sub New(ByVal GenerateName As String, ByVal MenuText As String)

        Me._GenerateName = GenerateName
        Me._MenuText = MenuText
    End Sub

    Public Property GenerateName() As String
        Get
            Return Me._GenerateName
        End Get
        Set(ByVal Value As String)
            Me._GenerateName = Value
        End Set
    End Property


    Public Property MenuText() As String
        Get
            Return _MenuText
        End Get
        Set(ByVal Value As String)
            _MenuText = Value
        End Set
    End Property


End Class

Public Class MenuTextCollection
    Inherits CollectionBase
    Private _MenuNameCollection As MenuNameCollection

    Public Sub New()

        _MenuNameCollection = New MenuNameCollection
    End Sub
    Default Public ReadOnly Property Item(ByVal Index As Integer) As MenuTextItem
        Get
            Return CType(List.Item(Index), MenuTextItem)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the pool lookup, this comparison is case-sensitive. An unknown name yields Nothing,
    ''' and if a name was added twice the first entry is returned.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal GenerateName As String) As MenuTextItem
        Get
            Dim menutextitem As MenuTextItem
            For Each menutextitem In List

                If menutextitem.GenerateName = GenerateName Then
                    Return menutextitem
                End If
            Next
        End Get
    End Property

    ''' <summary>
    ''' Scans the name left to right and takes the first character whose key is unclaimed. For
    ''' example, with F already used, "File" skips F and claims I, giving "F&amp;ile".
    ''' </summary>
    Public Function Add(ByVal GenerateName As String) As String
        Dim i As Integer
        ' The pool is checked before choosing, so the first Add after all 36 keys are taken starts
        ' again from an empty pool.
        If Me._MenuNameCollection.AllUsed Then
            Me._MenuNameCollection.ClearList()
        End If
        For i = 0 To GenerateName.Length - 1
            Dim s As String = Mid(GenerateName, i + 1, 1)
            If Not Me._MenuNameCollection.Item(s) Is Nothing AndAlso Not Me._MenuNameCollection.Item(s).Used Then
                Dim MenuText As String
                If i > 0 Then
                    MenuText = Left(GenerateName, i) + "&" + Right(GenerateName, GenerateName.Length - i)
                Else
                    MenuText = "&" + GenerateName

                End If
                Me._MenuNameCollection.Item(s).Used = True
                Dim item As New MenuTextItem(GenerateName, MenuText)
                List.Add(item)
                Return MenuText
            End If
        Next
        ' Reached when no character is free or the name is empty, in which case the result is just
        ' "&". The ampersand goes before the first character without marking any key, so that key
        ' may also be used by another caption.
        Dim menuText2 As String = "&" + GenerateName
        Dim item2 As New MenuTextItem(GenerateName, menuText2)
        List.Add(item2)
        Return menuText2
    End Function
End Class
