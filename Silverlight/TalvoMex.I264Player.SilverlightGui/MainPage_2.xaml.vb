' Swaps the page shown in PageContainer, and calls the before and after switch hooks on whichever
' of the outgoing and incoming pages implement IPageEvent.
Imports System.Windows

Partial Public Class MainPage_2

    Public Sub SwitchPage(ByVal page As FrameworkElement)
        If page Is Nothing Then
            Throw New ArgumentNullException("page", "page is nothing.")
        ElseIf Object.Equals(page, PageContainer.Content) Then
            Exit Sub
        End If

        Dim pageControlOut As IPageEvent = TryCast(PageContainer.Content, IPageEvent)
        Dim pageControlIn As IPageEvent = TryCast(page, IPageEvent)

        If pageControlOut IsNot Nothing Then
            pageControlOut.OnBeforeSwitchOut()
        End If

        If pageControlIn IsNot Nothing Then
            pageControlIn.OnBeforeSwitchIn()
        End If

        ' Both before-hooks run while the old page is still shown; both after-hooks run only once
        ' the new page is in place.
        PageContainer.Content = page

        If pageControlOut IsNot Nothing Then
            pageControlOut.OnAfterSwitchOut()
        End If

        If pageControlIn IsNot Nothing Then
            pageControlIn.OnAfterSwitchIn()
        End If
    End Sub

End Class
