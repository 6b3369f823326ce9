Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.Common.Interfaces.Components

''' <summary>
''' Front End Utilities
''' </summary>
Friend NotInheritable Class FrontEndUtils

    Private Shared ReadOnly Log As log4net.ILog =
        LoggingUtils.GetStaticLog(GetType(FrontEndUtils))

    ''' <summary>
    '''  We're going to use an arbitraty number <see langword="-1000" /> to represent
    '''  the aspect ratio of "stretch to fill".
    '''  
    '''  <para>
    '''    Because there could be many different (and external) aspect ratios, and the
    '''    "stretch to fill" aspect ratio, is internally represented by a specific
    '''    aspect ratio that is calculated from the dimensions of the outer container,
    '''    it's not feasible and scaleable to use real numbers to represent the
    '''    "stretch to fill" aspect ratio.
    '''  </para>
    '''  
    '''  <para>
    '''    Theoretically, arbitrary values in the range of [-&#8734;, 1.0) can be used
    '''    to represent this same aspect ratio. Thus, <see langword="-1000" /> is as
    '''    good as any other value :)
    '''  </para>
    ''' </summary>
    Public Shared ReadOnly VIDEOAREA_ASPECTRATIO_STRETCH_TO_FILL As Double = -1000

    ''' <summary>
    ''' Sentinel for "resize to fill", kept apart from stretch to fill. Both sentinels are below
    ''' 1, so they must be matched before the "below 1" fallback in LayoutVideoPlayArea, or that
    ''' branch would treat them as "use the video's own ratio".
    ''' </summary>
    Public Shared ReadOnly VIDEOAREA_ASPECTRATIO_RESIZE_TO_FILL As Double = -1001

    ''' <summary>
    ''' Only shared members, so this class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Enable or disable one monitor's "screen saver" / "screen blanker".
    ''' </summary>
    ''' <returns>
    '''  If the function succeeds, the return value is nonzero. If the function fails,
    '''  the return value is zero.
    '''  
    '''  To get extended error information, call <see cref="Marshal.GetLastWin32Error" />.
    ''' </returns>
    Public Shared Function ToggleScreenSaverEnable(ByVal isEnabled As Boolean) As Boolean
        ' Both calls are Windows API; elsewhere nothing is changed.
        If Not Utils.IsRunningOnWindows Then Return False

        ' The Win32 call takes the flag as an integer, not a Boolean.
        Dim boolParam As Integer = If(isEnabled, 1, 0) '' Convert to an integer value

        Dim ret As Integer = NativeMethods.SystemParametersInfo(17, boolParam, IntPtr.Zero, 0)

        ' The return value reflects only the SystemParametersInfo call. The
        ' SetThreadExecutionState result below is not checked.
        Dim result As Boolean = (ret > 0)

        ' Notify the system that the system and display is being used ...

        Dim es As New EXECUTION_STATE

        If (isEnabled) Then
            es = EXECUTION_STATE.ES_CONTINUOUS
        Else
            ' ES_CONTINUOUS makes the flags last for the calling thread until its next call.
            ' Disabling keeps both display and system awake, and enabling with ES_CONTINUOUS
            ' alone clears them again. Both calls should come from the same thread.
            es = EXECUTION_STATE.ES_CONTINUOUS Or EXECUTION_STATE.ES_DISPLAY_REQUIRED Or EXECUTION_STATE.ES_SYSTEM_REQUIRED
        End If

        NativeMethods.SetThreadExecutionState(es)

        Return result
    End Function

    ''' <summary>
    ''' Layout the video play area
    ''' </summary>
    Public Shared Sub LayoutVideoPlayArea(
            ByVal playerCore As IPlayerCore,
            ByVal videoAspectRatio As Double,
            ByVal outerContainer As Control,
            ByVal innerContainer As Control)

        If (playerCore Is Nothing) Then Return

        ' A Static local in a Shared method, so one array is shared by every call. In these
        ' states layout is skipped and the inner container keeps its previous bounds.
        Static UnstablePlayerStates() As PlayerState =
            {
                PlayerState.Close,
                PlayerState.Connecting,
                PlayerState.DirectShowPluginConfig,
                PlayerState.Initializing,
                PlayerState.Opening
            }

        If (Array.IndexOf(UnstablePlayerStates, playerCore.State) > -1) Then
            Return
        End If

        ' A zero dimension would make the Width / Height ratios below Infinity or NaN.
        If (outerContainer.Width = 0) OrElse (outerContainer.Height = 0) Then
            Log.Warn("Size of play area is resized to 0.")
            Return
        End If

        Dim aspectRatio As Double = videoAspectRatio
        Dim isResizeToFill As Boolean = False

        If (aspectRatio = VIDEOAREA_ASPECTRATIO_STRETCH_TO_FILL) Then

            '' If its a stretch to fill then the aspect ratio is adujsted to fill the control
            aspectRatio = outerContainer.Width / outerContainer.Height

        ElseIf (aspectRatio = VIDEOAREA_ASPECTRATIO_RESIZE_TO_FILL) Then

            '' The outer container will take the same size as the inner container, which is going to be
            '' the maximum size ensuring no black borders could be seen.
            '' Therefore now the aspect ratio should be the one from movie.
            isResizeToFill = True

            aspectRatio = playerCore.DisplayAspectRatio

        Else
            ' Any explicit ratio below 1 that is not a sentinel, including 0 and negatives,
            ' falls back to the video's display ratio. Portrait ratios therefore can't be
            ' requested here.
            If (aspectRatio < 1) Then
                aspectRatio = playerCore.DisplayAspectRatio
            End If
        End If

        ' Falls back to square if the core reports a non-positive ratio.
        If (aspectRatio <= 0) Then
            Log.Warn("Invalid aspect ratio")
            aspectRatio = 1.0
        End If

        '' Because the <see cref="Surface" /> always captures both the
        '' movie video and the black borders, we have to adjust the
        '' display rectangle of the movie video, by taking that into
        '' account. So, the displayed aspect ratio of the entire surface
        '' becomes the actual aspect ratio of the movie video, if there
        '' previously isn't any black borders. When there are
        '' black borders, the aspect ratio of the entire surface is
        '' stretched in order to accomodate the black borders.
        Dim aspectRatioForSurface As Double =
            (playerCore.DisplayAspectRatioWithBlackBorders / playerCore.DisplayAspectRatio * aspectRatio)

        '' Width vs Height to determine which dimension to use
        Dim preferWidth As Boolean =
            (outerContainer.Width / outerContainer.Height > aspectRatio)

        ' Resize to fill flips the choice, so the inner container covers the outer one and
        ' overflows on the other axis instead of showing borders. Example: outer 1000x500 with
        ' ratio 1.778 gives a width of 1000, a height of about 562 and a Y offset of about
        ' -31.
        If (isResizeToFill) Then
            preferWidth = Not preferWidth
        End If

        Dim newWidth, newHeight As Double

        ' When the outer area is wider than the ratio, height limits the fit. Example without
        ' borders: outer 1000x500 with ratio 16/9 gives height 500, width about 889 and an X
        ' offset of about 56.
        If (preferWidth) Then
            newHeight = outerContainer.Height

            ' The surface includes horizontal borders here. Growing it by aspectRatio /
            ' aspectRatioForSurface makes the video part inside it, not the whole surface,
            ' span the outer height, and the borders spill outside.
            If (aspectRatioForSurface < aspectRatio) Then
                newHeight = newHeight * aspectRatio / aspectRatioForSurface
            End If

            newWidth = newHeight * aspectRatioForSurface
        Else
            newWidth = outerContainer.Width

            ' Same idea for vertical borders: the video part spans the outer width.
            If (aspectRatioForSurface > aspectRatio) Then
                newWidth = newWidth / aspectRatio * aspectRatioForSurface
            End If

            newHeight = newWidth / aspectRatioForSurface
        End If

        ' Offsets go negative when the inner container is larger than the outer one. CInt
        ' rounds halves to even.
        innerContainer.Bounds =
            New Rectangle(CInt((outerContainer.Width - newWidth) / 2),
                          CInt((outerContainer.Height - newHeight) / 2), CInt(newWidth), CInt(newHeight))

        ' After playback ends, only the bounds are updated and the subtitle bounds keep their
        ' last value.
        If playerCore.State = PlayerState.Ended Then
            Return
        End If

        '' Subtitle control calculation
        Dim bottomOffset = Math.Max((newHeight - outerContainer.Height + 10) / newHeight, 0)

        ' bottomOffset is the fraction of the inner height outside the outer container, plus a
        ' 10 px margin, floored at 0. Example: inner 562.5 in outer 500 gives about 0.129, so
        ' the bounds are top 0.064 and height 0.871. A fitted inner of 500 still gives 0.02.
        Try
            '' We use a bounding box of (0,   0.5 - 0.5(1-x),    1,    1-x)
            ''           which is actually (     0,    x/2     ,    1,    1-x)
            ''                               left,     top     , width, height
            playerCore.SubtitleCalculationBounds =
                New RectangleF(0, CSng(bottomOffset / 2), 1, CSng(1 - bottomOffset))

        Catch ex As Exception
            ' A failure here is only logged, and the bounds set above stay applied.
            Log.Warn("Unable to set subtitle calculation bounds. ", ex)
        End Try
    End Sub

    ''' <summary>
    '''  Used to skip the <see cref="Control.Visible" /> property setter.
    ''' </summary>
    Public Shared Sub MonoHack_SetInternalVisible(ByVal control As Control, ByVal value As Boolean)
        ' The FieldInfo is looked up once and cached in a shared field for later calls.
        If (isVisibleField Is Nothing) Then
            isVisibleField = GetType(System.Windows.Forms.Control).GetField("is_visible", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        End If
        isVisibleField.SetValue(control, value)
    End Sub
    Private Shared isVisibleField As Reflection.FieldInfo

    ''' <summary>
    ''' Paint the background of the control.
    ''' </summary>
    Public Shared Sub PaintControlBackground(
        ByVal control As Control,
        ByVal location As Point,
        ByVal g As Graphics,
        ByVal clipRectangle As Rectangle)

        '' First of all, paint the color.
        If control.BackColor.A > 0 Then
            ' Fully transparent colors are skipped. Partly transparent ones blend over what is
            ' already on g.
            g.FillRectangle(ResPool.GetSolidBrush(control.BackColor), clipRectangle)
        End If

        '' Now paint the background image.
        If (control.BackgroundImage IsNot Nothing) Then
            DrawBackgroundImage(control, g, location)
        End If
    End Sub

    ''' <summary>
    ''' Draws the image in the specified control's background.
    ''' </summary>
    ''' <param name="g">
    '''  The <see cref="Graphics" /> to draw upon.
    ''' </param>
    ''' <param name="controlLocation">
    '''  The origin of the control's client area.  This is used to translate the
    '''  <see cref="Control.BackgroundImage" /> bounds when considering
    '''  <see cref="Control.BackgroundImageLayout" /> placement modes.
    ''' </param>
    Private Shared Sub DrawBackgroundImage(
    ByVal control As Control, ByVal g As Graphics, ByVal controlLocation As Point)

        '' Rectangle variable for setting up the image position background of control
        Dim imageBounds As Rectangle

        ' The texture brush tiles from the Graphics origin, not from controlLocation.
        If (control.BackgroundImageLayout = ImageLayout.Tile) Then

            '' If we're in 'tile' mode, then we just paint image bounds
            '' starting from the origin. Irrelevant of the clipping rectangle.
            Using textureBrush As New TextureBrush(control.BackgroundImage, WrapMode.Tile)
                imageBounds = control.ClientRectangle
                imageBounds.Offset(controlLocation)
                g.FillRectangle(textureBrush, imageBounds)
            End Using
            Return
        End If
        ' Each half is divided separately. Example: client width 101 and image width 50 gives
        ' 50 - 25 = 25.
        If (control.BackgroundImageLayout = ImageLayout.Center) Then

            '' If we're in 'center' mode, then we paint the image bounds
            '' starting from the center.
            imageBounds.Location =
                New Point(control.ClientSize.Width \ 2 - control.BackgroundImage.Width \ 2,
                          control.ClientSize.Height \ 2 - control.BackgroundImage.Height \ 2)
            imageBounds.Size = control.BackgroundImage.Size
        ElseIf (control.BackgroundImageLayout = ImageLayout.None) Then

            '' If we're in 'none' mode, then we paint the image bounds
            '' unchanged starting from the origin.
            imageBounds.Location = Point.Empty
            imageBounds.Size = control.BackgroundImage.Size
        ElseIf (control.BackgroundImageLayout = ImageLayout.Stretch) Then

            '' If we're in 'stretch' mode, then we paint the image bounds
            '' to fill the entire client area of the control, regardless of
            '' image aspect ratio.
            imageBounds = control.ClientRectangle
        ElseIf (control.BackgroundImageLayout = ImageLayout.Zoom) Then

            '' If we're in 'zoom' mode, then we paint the image bounds
            '' to fill the largest portion of the control that still allows
            '' the image to fit while maintaining aspect ratio.  Centering
            '' also occurs.
            imageBounds = control.ClientRectangle

            ' An image ratio equal to the client ratio takes the horizontal branch. Example: a
            ' 200x100 image in a 100x100 client gives height 50 and Y 25.
            If control.BackgroundImage.Width / CDbl(control.BackgroundImage.Height) >= imageBounds.Width / CDbl(imageBounds.Height) Then

                '' Horizontal image
                imageBounds.Height = CInt(control.BackgroundImage.Height * (imageBounds.Width / CDbl(control.BackgroundImage.Width)))
                imageBounds.Y = (control.ClientRectangle.Height - imageBounds.Height) \ 2
            Else
                '' Vertical image
                imageBounds.Width =
                    CInt(control.BackgroundImage.Width * (imageBounds.Height / CDbl(control.BackgroundImage.Height)))
                imageBounds.X = (control.ClientRectangle.Width - imageBounds.Width) \ 2
            End If
        Else

            '' Unknown layout modes are not painted.
            Return
        End If

        ' Every non-tile layout is computed in client coordinates and shifted here in one
        ' step.
        imageBounds.Offset(controlLocation)
        g.DrawImage(control.BackgroundImage, imageBounds)
    End Sub

End Class
