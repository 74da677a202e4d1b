' A keyboard-driven list menu drawn with GTA.Graphics, where each row shows a description plus
' appended text and may have a preview image loaded from a file. The caller must call Tick on
' every frame to draw it and pass key presses to keydown, which moves the selection and reports
' Enter. Arrow keys take control away from the player and start a countdown in timeResetControl.
' Each text draw in drawTextAuxEffect lowers that countdown, and control comes back when it runs
' out or when the menu is closed.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA

Public Class Menuz
    ''' <summary>
    ''' The preview texture is loaded once, when the item is built; if the file is missing or
    ''' loading throws, bDrawTexture stays False and Tick skips the preview.
    ''' </summary>
    Private Class TMenuItem
        Public description As String
        Public descriptionAdd As String
        Public imgPreview As String
        Public texturePreview As Texture
        Public bDrawTexture As Boolean = False
        Public name As String

        Public Sub New(sDescr As String, sImg As String)
            description = sDescr
            imgPreview = sImg

            If IO.File.Exists(sImg) Then
                Try
                    texturePreview = New Texture(IO.File.ReadAllBytes(imgPreview))
                    bDrawTexture = True
                Catch
                End Try
            End If
        End Sub
    End Class

    Public bMenuON As Boolean = False
    ''' <summary>
    ''' Selected row. Tick underlines it only when it is above -1, and keydown wraps it within 0 to
    ''' items.Count - 1.
    ''' </summary>
    Public index As Short = 0
    Dim items As New List(Of TMenuItem)
    Dim tmpItem As TMenuItem

    Public width_Coef As Double = 1
    Public height_Coef As Double = 1
    Public textColor As Color = Color.White
    Public textShadowColor As Color = Color.Black
    Public textBackColor As Color = Color.FromArgb(100, 0, 0, 0)
    Public lineHeight As Short = 25
    Public menuTitle As String = ""

    Public textureLeft As Short = 500
    Public textureTop As Short = 100
    Public textureWidth As Short = 200
    Public textureHeight As Short = 200
    ''' <summary>
    ''' Set to 1000 by the arrow keys and lowered in drawTextAuxEffect; while it is above zero,
    ''' character control is held off.
    ''' </summary>
    Dim timeResetControl As Double = 0
    Public player As Player

    Public Sub New(sTitle As String, TPlayer As Player)
        menuTitle = sTitle
        player = TPlayer
    End Sub
    Public Sub addItem(sName As String, sDescr As String, sDescrAdd As String, Optional sImg As String = "")
        tmpItem = New TMenuItem(sDescr, sImg)
        tmpItem.name = sName
        tmpItem.descriptionAdd = sDescrAdd
        items.Add(tmpItem)
    End Sub
    ''' <summary>
    ''' A non-empty sName updates the first item with that name and does nothing if none matches; an
    ''' empty sName uses the position TIndex, which throws if it is out of range.
    ''' </summary>
    Public Sub updateDescription(sName As String, TIndex As Short, sNewDescr As String)
        If sName <> "" Then
            For Each item In items
                If item.name = sName Then
                    item.description = sNewDescr
                    Exit For
                End If
            Next
        Else
            items.Item(TIndex).description = sNewDescr
        End If
    End Sub
    ''' <summary>
    ''' Works like updateDescription, but sets the text appended after the description.
    ''' </summary>
    Public Sub updateAdditionalDescription(sName As String, TIndex As Short, sNewDescr As String)
        If sName <> "" Then
            For Each item In items
                If item.name = sName Then
                    item.descriptionAdd = sNewDescr
                    Exit For
                End If
            Next
        Else
            items.Item(TIndex).descriptionAdd = sNewDescr
        End If
    End Sub
    Public Sub Tick(e As GTA.Graphics)
        If bMenuON Then
            drawTextAuxEffect(e, menuTitle, 20, lineHeight)
            For Each item In items
                ' Row i is drawn at y = lineHeight + 40 + lineHeight * i before scaling, so with
                ' lineHeight 25 the rows sit at 65, 90, 115 and so on.
                drawTextAuxEffect(e, item.description + item.descriptionAdd, 20, lineHeight + 40 + (lineHeight * items.IndexOf(item)))
            Next

            If index > -1 Then
                ' The underline is drawn twice: first in the shadow colour at +60, then in the
                ' text colour 2 units higher, so the shadow shows below it. For index 1 that gives
                ' y 110 and 108.
                e.DrawLine(20 * width_Coef, (lineHeight + 60 + (lineHeight * index)) * height_Coef, (20 + 250) * width_Coef, (lineHeight + 60 + (lineHeight * index)) * height_Coef, 3, textShadowColor)
                e.DrawLine(20 * width_Coef, (lineHeight + 58 + (lineHeight * index)) * height_Coef, (20 + 250) * width_Coef, (lineHeight + 58 + (lineHeight * index)) * height_Coef, 3, textColor)

                Try
                    If items(index).bDrawTexture Then
                        ' The preview moves down by lineHeight for each row, so for index 2 its
                        ' top is 150 before scaling.
                        e.DrawSprite(items(index).texturePreview, textureLeft * width_Coef, (lineHeight * index + textureTop) * height_Coef, textureWidth * height_Coef, textureHeight * height_Coef, 0)
                    End If
                Catch

                End Try

            End If
        ElseIf timeResetControl > 0 Then
            ' A menu closed before the countdown ends gives control back at once.
            timeResetControl = 0
            player.CanControlCharacter = True
        End If
    End Sub
    ''' <summary>
    ''' Returns True only for Enter while the menu is on, leaving the caller to act on index. Down
    ''' on the last row goes to 0, and Up on row 0 goes to the last row.
    ''' </summary>
    Public Function keydown(key As Keys) As Boolean
        If bMenuON Then
            If key = Keys.Up Then
                index -= 1
                ' This keeps the arrow keys from also moving the character until the countdown
                ' runs out.
                player.CanControlCharacter = False
                timeResetControl = 1000
            ElseIf key = Keys.Down Then
                index += 1
                player.CanControlCharacter = False
                timeResetControl = 1000
            ElseIf key = Keys.Enter Then
                Return True
            End If

            If index > items.Count - 1 Then
                index = 0
            End If
            If index < 0 Then
                index = items.Count - 1
            End If
        End If

        Return False
    End Function
    Private Sub drawTextAuxEffect(e As GTA.Graphics, text As String, x As Double, y As Double)
        ' The shaded box starts 148 right and 11 down from the text origin and is 400 by 29, with
        ' the alpha set by textBackColor.
        e.DrawRectangle((x + 148) * width_Coef, (y + 11) * height_Coef, 400 * width_Coef, 29 * height_Coef, textBackColor)
        ' The shadow is drawn first, 2 units down and to the right, so the main text is drawn over
        ' it.
        e.DrawText(text, (x + 2) * width_Coef, (y + 2) * height_Coef, textShadowColor)
        e.DrawText(text, x * width_Coef, y * height_Coef, textColor)

        ' The countdown drops by 10 on each text draw, which is one per item plus the title each
        ' Tick. With 4 items that is 50 per Tick, so 1000 lasts 20 Ticks. It runs only while the
        ' menu is drawn; Tick ends it at once when the menu is closed.
        If timeResetControl > 0 Then
            timeResetControl -= 10
            If timeResetControl <= 0 Then
                player.CanControlCharacter = True
            End If
        End If
    End Sub
End Class
