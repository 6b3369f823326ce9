' Shared helpers: classifying a point as a window-resize edge or corner, one Json.NET settings
' object that records type names, null-aware equality, and measuring an element's distance from
' each edge of the root visual. The geometry helpers read Application.Current.RootVisual, so they
' need the root visual to be set and laid out.
Imports System
Imports System.Windows
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports Newtonsoft.Json

Public NotInheritable Class Utils

    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Classifies pos against a band of width margin along each edge of the root visual, and
    ''' corners take precedence over edges. Example: with a root of 800 by 600, margin 5 and pos (2,
    ''' 598), X &lt; 5 and Y &gt; 595, so the result is BottomLeft. A point outside every band
    ''' returns Nothing. The comparisons are strict, so X equal to margin is not on the left edge.
    ''' </summary>
    Public Shared Function GetPointResizePosition(ByVal pos As Point, ByVal margin As Integer) As ResizePosition?
        Dim r As ResizePosition?
        Dim height As Double = Application.Current.RootVisual.RenderSize.Height
        Dim width As Double = Application.Current.RootVisual.RenderSize.Width
        If pos.X < margin Then
            If pos.Y < margin Then
                r = ResizePosition.TopLeft
            ElseIf pos.Y > height - margin Then
                r = ResizePosition.BottomLeft
            Else
                r = ResizePosition.Left
            End If
        ElseIf pos.X > width - margin Then
            If pos.Y < margin Then
                r = ResizePosition.TopRight
            ElseIf pos.Y > height - margin Then
                r = ResizePosition.BottomRight
            Else
                r = ResizePosition.Right
            End If
        Else
            If pos.Y < margin Then
                r = ResizePosition.Top
            ElseIf pos.Y > height - margin Then
                r = ResizePosition.Bottom
            End If
        End If
        Return r
    End Function

    Public Shared Function GetSerializationSettingsWithTypeName() As JsonSerializerSettings
        ' Static local: one settings object is created on the first call and returned to every
        ' caller, so changing it changes it for all of them. TypeNameHandling.Auto writes type
        ' names where the runtime type differs from the declared type.
        Static settings As New JsonSerializerSettings() With {.TypeNameHandling = TypeNameHandling.Auto, .TypeNameAssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Full}
        Return settings
    End Function

    ''' <summary>
    ''' Two Nothing values are equal. If only one is Nothing, or either cannot be cast to T, they
    ''' are unequal. Only two T instances reach predicate.
    ''' </summary>
    Public Shared Function SafeEquals(Of T As Class)(ByVal a As Object, ByVal b As Object, ByVal predicate As Func(Of T, T, Boolean)) As Boolean
        Dim result As Boolean
        If a Is Nothing AndAlso b Is Nothing Then
            result = True
        Else
            Dim oa As T
            Dim ob As T
            oa = TryCast(a, T)
            ob = TryCast(b, T)
            If oa Is Nothing OrElse ob Is Nothing Then
                result = False
            Else
                result = predicate.Invoke(oa, ob)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Always False here.
    ''' </summary>
    Public Shared ReadOnly Property IsDesignMode As Boolean
        Get
            Return False
        End Get
    End Property

    Public Shared Function GetElementMarginRelativeToRootVisual(ByVal element As UIElement) As Thickness
        If element Is Nothing Then Throw New ArgumentNullException("element", "element is nothing.")
        Dim root As UIElement = System.Windows.Application.Current.RootVisual
        ' Maps the element's top-left and bottom-right corners into root coordinates. Left and top
        ' come from the mapped origin; right and bottom are the root size minus the mapped far
        ' corner.
        Dim trans As System.Windows.Media.GeneralTransform = element.TransformToVisual(root)
        Dim margin As System.Windows.Point = trans.Transform(New Point(0, 0))
        Dim origSize As System.Windows.Point = trans.Transform(New Point(element.RenderSize.Width, element.RenderSize.Height))
        ' Example: a root of 800 by 600 and an untransformed element of 100 by 50 at (20, 30) give
        ' Thickness(20, 30, 800 - 120, 600 - 80) = (20, 30, 680, 520).
        Dim result As System.Windows.Thickness = New System.Windows.Thickness(margin.X, margin.Y, root.RenderSize.Width - origSize.X, root.RenderSize.Height - origSize.Y)
        Return result
    End Function

End Class
