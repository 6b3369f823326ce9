' Fills a panel with numbered labels showing movie names. When the window is shown, it is placed
' 10 pixels inside the lower-right corner of the primary screen's working area, it gets
' close-on-click handlers and it fades in. Clicking anywhere closes it, except on the launch
' label, which first starts I264Player.exe with -showLatest and then closes the window.
Imports TalvoMex.I264Player.Common
Imports System.Linq

Public Class NewMovieNotificationWindow

    Public Sub SetMovies(movies As IEnumerable(Of MovieItem))

        If movies Is Nothing Then
            Throw New ArgumentNullException("movies", "movies is nothing.")

        End If

        Dim font As Font = Drawing.SystemFonts.MessageBoxFont
        ' GetHeight returns a fractional value, and narrowing the sum to Integer rounds it; for
        ' example, 15.96 + 6 gives 22.
        Dim itemHeight As Integer = font.GetHeight() + 6
        Dim index As Integer = 0
        For Each movie In movies
            Dim label As New Label
            label.Font = font
            label.ForeColor = Color.White
            label.AutoEllipsis = True
            label.Text = String.Format("{0}. {1}", index + 1, movie.Name)
            label.TextAlign = ContentAlignment.TopLeft
            label.AutoSize = False
            label.Size = New Size(Me.panMovieListContainer.Width - Me.panMovieListContainer.Padding.Horizontal, itemHeight)

            Me.panMovieListContainer.Controls.Add(label)

            index += 1
        Next

        ' Trims the panel to a whole number of rows, capped by the movie count: with a height of
        ' 100 and rows of 22 it becomes 88, and with two movies it becomes 44.
        Me.panMovieListContainer.Height = Math.Min(Me.panMovieListContainer.Height - Me.panMovieListContainer.Height Mod itemHeight, index * itemHeight)
    End Sub
  
    Private Sub tmrFadeIn_Tick(sender As Object, e As EventArgs) Handles tmrFadeIn.Tick
        ' Steps of 0.05 take 20 ticks to go from 0 to 1.
        Me.Opacity += 0.05
        If Me.Opacity >= 1 Then
            Me.tmrFadeIn.Stop()
        End If
    End Sub

    Private Sub NewMovieNotificationWindow_Click(sender As Object, e As EventArgs) Handles Me.Click
        Me.Close()
    End Sub

    Private Sub AttachClickCloseEvents(controls As Control.ControlCollection)
        ' Recurses into child controls so that a click on any nested control closes the window.
        ' lblLaunch and its children are skipped, so clicking the label runs only its own handler,
        ' which launches the player before closing.
        For Each control As Control In controls
            If Object.ReferenceEquals(control, Me.lblLaunch) Then
                Continue For
            End If
            AddHandler control.Click, Sub()
                                          Me.Close()
                                      End Sub
            AttachClickCloseEvents(control.Controls)
        Next
    End Sub

    Private Sub NewMovieNotificationWindow_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Me.TopMost = True
        Me.Location = New Point(Screen.PrimaryScreen.WorkingArea.Right - Me.Width - 10, Screen.PrimaryScreen.WorkingArea.Bottom - Me.Height - 10)

        AttachClickCloseEvents(Me.Controls)

        Me.tmrFadeIn.Start()
    End Sub

    Private Sub lblLaunch_Click(sender As Object, e As EventArgs) Handles lblLaunch.Click
        Dim p As Process = Utils.CreateManagedProcess("I264Player.exe", "-showLatest")
        p.Start()
        p.Close()

        Me.Close()
    End Sub
End Class
