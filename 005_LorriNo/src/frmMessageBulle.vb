''' <summary>Bulle d'information sans bordure qui glisse vers sa place en apparaissant (GoUp) et disparaît en fondu (GoAway).</summary>
Friend Class frmMessageBulle
    Inherits Form
    ''' <summary>
    ''' Target opacity for GoUp on a 0–255 scale; SetOpacite divides by 255 to get Form.Opacity's
    ''' 0–1 range.
    ''' </summary>
    Public OpaciteNominale As Integer = 255
    ''' <summary>
    ''' Opacite mirrors Opacity as an integer for the Tick. Cible is the target opacity, DestX/DestY
    ''' the target position, and Pas the pixel step, where 0 means no move.
    ''' </summary>
    Private Opacite, Cible, DestX, DestY, Pas As Integer
    Private Partir As Boolean
    Private ReadOnly lInfos As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
    ''' <summary>
    ''' Each 10 ms tick advances both the fade and the move.
    ''' </summary>
    Private WithEvents Minuterie As New Timer With {.Interval = 10}

    Public Sub frmMessageBulle_Load(sender As Object, e As EventArgs)
        FormBorderStyle = FormBorderStyle.None : StartPosition = FormStartPosition.Manual : ShowInTaskbar = False
        Size = New Size(360, 50) : BackColor = Color.LightYellow
        Controls.Add(lInfos)
    End Sub

    Public Sub SetOpacite(pOpacite As Integer)
        Opacite = pOpacite
        Opacity = pOpacite / 255
    End Sub

    Public Sub SetInfos(pTexte As String)
        lInfos.Text = pTexte
    End Sub

    ''' <summary>Déplace la fenêtre jusqu'en (x, y), de pPas pixels par pas.</summary>
    Public Sub BackGround_Move(x As Integer, y As Integer, pPas As Integer)
        DestX = x : DestY = y : Pas = pPas
        Minuterie.Start()
    End Sub

    Public Sub GoUp()
        Cible = OpaciteNominale
        Minuterie.Start()
    End Sub

    Public Sub GoAway()
        ' Partir makes the Tick close the form once opacity reaches 0 and any move has finished.
        Cible = 0 : Partir = True
        Minuterie.Start()
    End Sub

    Private Sub Minuterie_Tick(sender As Object, e As EventArgs) Handles Minuterie.Tick
        ' Steps toward Cible by at most 8 without overshooting. From 250 to 255 it moves 5; from
        ' 255 down to 0 it takes 32 ticks (31 of 8, then 7).
        If Opacite <> Cible Then SetOpacite(Opacite + Math.Sign(Cible - Opacite) * Math.Min(8, Math.Abs(Cible - Opacite)))
        ' Each axis moves independently by at most Pas toward its destination: Left 100 toward
        ' DestX 130 with Pas 20 goes to 120, then 130.
        If Pas > 0 Then Location = New Point(Left + Math.Sign(DestX - Left) * Math.Min(Pas, Math.Abs(DestX - Left)), Top + Math.Sign(DestY - Top) * Math.Min(Pas, Math.Abs(DestY - Top)))
        ' The timer stops only when the opacity has reached its target and, if moving, the window
        ' is at (DestX, DestY).
        If Opacite = Cible AndAlso (Pas = 0 OrElse Location = New Point(DestX, DestY)) Then
            Minuterie.Stop()
            If Partir Then Close()
        End If
    End Sub
End Class
