Imports GTA
Imports System.Windows.Forms

''' <summary>
''' A text menu drawn every frame: a title, the items with their values, the selected one marked
''' and its help lines. Keys come from the keyboard (keydown) or the pad (main_tick).
''' </summary>
Public Class Menuz

    Public Class TMenuItem
        Public name As String
        Public text As String
        Public description_full As New List(Of String)
        ''' <summary>The value shown beside the text: a name, a number, True or False.</summary>
        Public descriptionAdd As String = ""
        ''' <summary>The item takes typed text into descriptionAdd.</summary>
        Public bTextImput As Boolean = False
        Public oVariable As Object
    End Class

    Public items As New List(Of TMenuItem)
    Public index As Integer = 0
    Public bMenuON As Boolean = False
    Private sTitle As String
    ' Pad keys held at the last poll, so each press acts once.
    Private bUpWasDown, bDownWasDown, bAcceptWasDown As Boolean

    Public Sub New(ByVal title As String)
        sTitle = title
    End Sub

    Public ReadOnly Property count As Integer
        Get
            Return items.Count
        End Get
    End Property

    Public Sub addItem(ByVal name As String, ByVal text As String, Optional ByVal description1 As String = "", Optional ByVal description2 As String = "", Optional ByVal description3 As String = "", Optional ByVal oVariable As Object = Nothing)
        Dim item As New TMenuItem
        item.name = name
        item.text = text
        item.oVariable = oVariable
        For Each d As String In New String() {description1, description2, description3}
            If d <> "" Then item.description_full.Add(d)
        Next
        items.Add(item)
    End Sub

    Public Function findItem(ByVal name As String) As TMenuItem
        If name = "" Then Return actualItem()
        For Each item As TMenuItem In items
            If item.name = name Then Return item
        Next
        Return Nothing
    End Function

    Public Function actualItem() As TMenuItem
        If index < 0 OrElse index >= items.Count Then Return Nothing
        Return items(index)
    End Function

    ''' <summary>
    ''' Removes the named item ("" is the selected one).
    ''' </summary>
    Public Sub remove(ByVal name As String)
        Dim item As TMenuItem = findItem(name)
        If item IsNot Nothing Then items.Remove(item)
        If index >= items.Count Then index = items.Count - 1
    End Sub

    Public Sub updateDescription(ByVal name As String, ByVal text As String)
        Dim item As TMenuItem = findItem(name)
        If item IsNot Nothing Then item.text = text
    End Sub

    Public Sub updateAdditionalDescription(ByVal name As String, ByVal value As String)
        Dim item As TMenuItem = findItem(name)
        If item IsNot Nothing Then item.descriptionAdd = value
    End Sub

    ''' <summary>
    ''' Pad keys already held when the menu opens don't act on it.
    ''' </summary>
    Public Sub Show()
        bMenuON = True
        bUpWasDown = Game.isGameKeyPressed(GameKey.NavUp)
        bDownWasDown = Game.isGameKeyPressed(GameKey.NavDown)
        bAcceptWasDown = Game.isGameKeyPressed(GameKey.NavAccept)
    End Sub

    Public Sub Hide()
        bMenuON = False
    End Sub

    Private Sub move(ByVal stepSize As Integer)
        If items.Count = 0 Then Exit Sub
        index += stepSize
        If index >= items.Count Then index = 0
        If index < 0 Then index = items.Count - 1
    End Sub

    ''' <summary>
    ''' On an open menu Up and Down move the selection, wrapping around, and Enter returns True.
    ''' </summary>
    Public Function keydown(ByVal key As Keys) As Boolean
        If Not bMenuON Then Return False
        If key = Keys.Up Then
            move(-1)
        ElseIf key = Keys.Down Then
            move(1)
        ElseIf key = Keys.Enter Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Polls the pad every tick; True when accept is pressed on the open menu.
    ''' </summary>
    Public Function main_tick() As Boolean
        Dim bUp As Boolean = Game.isGameKeyPressed(GameKey.NavUp)
        Dim bDown As Boolean = Game.isGameKeyPressed(GameKey.NavDown)
        Dim bAccept As Boolean = Game.isGameKeyPressed(GameKey.NavAccept)
        Dim bPressed As Boolean = bMenuON AndAlso bAccept AndAlso Not bAcceptWasDown
        If bMenuON AndAlso bUp AndAlso Not bUpWasDown Then move(-1)
        If bMenuON AndAlso bDown AndAlso Not bDownWasDown Then move(1)
        bUpWasDown = bUp : bDownWasDown = bDown : bAcceptWasDown = bAccept
        Return bPressed
    End Function

    Public Sub Tick(ByVal g As Graphics)
        If Not bMenuON Then Exit Sub
        Dim y As Integer = 100
        g.DrawText(sTitle, 40, y)
        For i As Integer = 0 To items.Count - 1
            y += 25
            Dim sLine As String = If(i = index, "> ", "  ") & items(i).text
            If items(i).descriptionAdd <> "" Then sLine &= ": " & items(i).descriptionAdd
            g.DrawText(sLine, 40, y)
        Next
        If actualItem() IsNot Nothing Then
            For Each d As String In actualItem().description_full
                y += 25
                g.DrawText(d, 40, y)
            Next
        End If
    End Sub

    Private Function digit(ByVal key As Keys) As String
        If key >= Keys.D0 AndAlso key <= Keys.D9 Then Return CStr(key - Keys.D0)
        If key >= Keys.NumPad0 AndAlso key <= Keys.NumPad9 Then Return CStr(key - Keys.NumPad0)
        Return ""
    End Function

    ''' <summary>
    ''' Adds chars to the selected text item's value, or takes the last one off with Backspace.
    ''' </summary>
    Private Sub typeInto(ByVal key As Keys, ByVal sChars As String)
        Dim item As TMenuItem = actualItem()
        If item Is Nothing OrElse Not item.bTextImput Then Exit Sub
        If key = Keys.Back Then
            If item.descriptionAdd.Length > 0 Then item.descriptionAdd = item.descriptionAdd.Substring(0, item.descriptionAdd.Length - 1)
        Else
            item.descriptionAdd &= sChars
        End If
    End Sub

    ''' <summary>
    ''' Letters (capitals with Shift), digits and space.
    ''' </summary>
    Public Sub getKeyInput(ByVal key As Keys)
        Dim s As String = digit(key)
        If key >= Keys.A AndAlso key <= Keys.Z Then
            s = key.ToString()
            If Not Game.isKeyPressed(Keys.ShiftKey) Then s = s.ToLower()
        ElseIf key = Keys.Space Then
            s = " "
        End If
        typeInto(key, s)
    End Sub

    ''' <summary>
    ''' Digits; without bPositiveOnly a minus sign may lead.
    ''' </summary>
    Public Sub getKeyInputInteger(ByVal key As Keys, ByVal bPositiveOnly As Boolean)
        Dim s As String = digit(key)
        If Not bPositiveOnly AndAlso (key = Keys.OemMinus OrElse key = Keys.Subtract) AndAlso actualItem() IsNot Nothing AndAlso actualItem().descriptionAdd = "" Then s = "-"
        typeInto(key, s)
    End Sub

    ''' <summary>
    ''' Digits and one decimal point.
    ''' </summary>
    Public Sub getKeyInputDouble(ByVal key As Keys)
        Dim s As String = digit(key)
        Dim sPoint As String = Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
        If (key = Keys.OemPeriod OrElse key = Keys.Decimal) AndAlso actualItem() IsNot Nothing AndAlso Not actualItem().descriptionAdd.Contains(sPoint) Then s = sPoint
        typeInto(key, s)
    End Sub

End Class
