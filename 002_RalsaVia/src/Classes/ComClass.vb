Imports System.Web
Imports RalsaVia.Classes

Namespace Classes


    ''' <summary>
    ''' Bridge for an embedded web page. Every public member returns early once IsDisposed is set,
    ''' so calls from the page after that raise no events.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Class ComClass
        Private _IsDisposed As Boolean = False
        Property IsDisposed() As Boolean
            Get
                Return _IsDisposed
            End Get
            Set(ByVal value As Boolean)
                _IsDisposed = value
            End Set
        End Property

        Public Event PageLoadComplete()
        Public Event PageUnloadComplete()
        Public Event SearchLinkClicked(ByVal URL As String, ByVal Name As String)
        Public Event ContentUpdated(ByVal CourseID As String, ByVal Title As String, ByVal Category As String, ByVal SubCategory As String, ByVal URL As String, ByVal SubCourseID As String, ByVal Guid As String)
        Public Event RecordCountRecieved(ByVal Count As Integer)

        ''' <summary>
        ''' Returns an empty string in every case, so the caller always gets a string back whether
        ''' or not the event was raised.
        ''' </summary>
        Public Function PageLoaded() As String
            If _IsDisposed Then Return ""
            RaiseEvent PageLoadComplete()
            Return ""
        End Function

        Public Function PageUnloaded() As String
            If _IsDisposed Then Return ""
            RaiseEvent PageUnloadComplete()
            Return ""
        End Function

        Public Sub LinkClicked(ByVal Url As String, ByVal Name As String)
            If _IsDisposed Then Return
            RaiseEvent SearchLinkClicked(Url, Name)
        End Sub

        Public Sub UpdateRecordCount(ByVal Count As String)
            If _IsDisposed Then Return
            ' CInt rounds a decimal string ("2.5" gives 2) and throws on text that is not numeric;
            ' nothing here catches it.
            RaiseEvent RecordCountRecieved(CInt(Count))
        End Sub

        Public Sub Update(ByVal CourseID As String, ByVal Title As String, ByVal Category As String, ByVal SubCategory As String, ByVal URL As String, ByVal SubCourseID As String, ByVal Guid As String)
            If _IsDisposed Then Return
            RaiseEvent ContentUpdated(CourseID, Title, Category, SubCategory, URL, SubCourseID, Guid)
        End Sub


    End Class

End Namespace
