' Process-wide caches of GDI+ drawing objects: solid brushes keyed by color, and StringFormat
' instances keyed by alignment, ellipsis and mnemonic options. Both dictionaries are guarded by
' locking on themselves. Callers receive the shared cached instance, so disposing or changing it
' would affect every other user.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Text

Public NotInheritable Class ResPool
    Private Shared ReadOnly _solidBrushes As New Dictionary(Of Color, Brush)
    Private Shared ReadOnly _stringFormats As New Dictionary(Of Integer, StringFormat)
    Public Shared Function GetStringFormat(textAlign As ContentAlignment, autoEllipsis As Boolean, useMnemonic As Boolean) As StringFormat
        Dim ret As StringFormat = Nothing
        ' ContentAlignment values are single bits no higher than BottomRight (&H400), so the
        ' option bits cannot collide with them. For example, MiddleCenter (&H20) with both options
        ' gives &H110020.
        Dim key As Integer = CInt(textAlign)
        If autoEllipsis Then
            key = key Or &H10000
        End If
        If useMnemonic Then
            key = key Or &H100000
        End If
        SyncLock _stringFormats
            If _stringFormats.TryGetValue(key, ret) Then
                Return ret
            End If
        End SyncLock
        ' The lock is released while the format is built, so two threads missing the same key may
        ' each build one. The later assignment then replaces the earlier one in the cache.
        ret = New StringFormat()
        ret.FormatFlags = StringFormatFlags.LineLimit
        ' A value outside the nine named alignments keeps StringFormat's default Near and Near
        ' alignment.
        Select Case textAlign
            Case ContentAlignment.TopLeft
                ret.LineAlignment = StringAlignment.Near
                ret.Alignment = StringAlignment.Near
            Case ContentAlignment.TopCenter
                ret.LineAlignment = StringAlignment.Near
                ret.Alignment = StringAlignment.Center
            Case ContentAlignment.TopRight
                ret.LineAlignment = StringAlignment.Near
                ret.Alignment = StringAlignment.Far
            Case ContentAlignment.MiddleLeft
                ret.LineAlignment = StringAlignment.Center
                ret.Alignment = StringAlignment.Near
            Case ContentAlignment.MiddleCenter
                ret.LineAlignment = StringAlignment.Center
                ret.Alignment = StringAlignment.Center
            Case ContentAlignment.MiddleRight
                ret.LineAlignment = StringAlignment.Center
                ret.Alignment = StringAlignment.Far
            Case ContentAlignment.BottomLeft
                ret.LineAlignment = StringAlignment.Far
                ret.Alignment = StringAlignment.Near
            Case ContentAlignment.BottomCenter
                ret.LineAlignment = StringAlignment.Far
                ret.Alignment = StringAlignment.Center
            Case ContentAlignment.BottomRight
                ret.LineAlignment = StringAlignment.Far
                ret.Alignment = StringAlignment.Far
        End Select
        ret.HotkeyPrefix = (If(useMnemonic, HotkeyPrefix.Show, HotkeyPrefix.None))
        ret.Trimming = (If(autoEllipsis, StringTrimming.EllipsisCharacter, StringTrimming.Character))
        SyncLock _stringFormats
            _stringFormats(key) = ret
        End SyncLock
        Return ret
    End Function
    Public Shared Function GetSolidBrush(color As Color) As Brush
        Dim ret As Brush = Nothing
        ' The whole lookup-or-create runs under the lock, so each color maps to one brush that is
        ' reused on every later call.
        SyncLock _solidBrushes
            If _solidBrushes.TryGetValue(color, ret) Then
                Return ret
            Else
                ret = New SolidBrush(color)
                _solidBrushes(color) = ret
                Return ret
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' A private constructor, so the class is used only through its shared functions.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
