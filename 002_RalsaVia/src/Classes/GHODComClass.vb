Imports System.Threading
Imports System.Net.Dns
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports Microsoft.Win32

Namespace Classes

    ''' <summary>
    ''' Changing these IDs breaks COM clients registered against them.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True), Microsoft.VisualBasic.ComClass(GHODComClass.ClassId, GHODComClass.InterfaceId, GHODComClass.EventsId)> _
    Public Class GHODComClass
        Public Const ClassId As String = "100c844d-a5f5-47e2-8074-28cf1f2c9684"
        Public Const InterfaceId As String = "46f559f4-b493-4223-8323-cdf14358c598"
        Public Const EventsId As String = "f4389ec4-5126-4039-95a8-56507084dbd9"

        ''' <summary>
        ''' Shared, so the last Initialize call wins.
        ''' </summary>
        Private Shared _GHODObject As Object = Nothing
        Public Shared ReadOnly Property GHODObject() As Object
            Get
                Return _GHODObject
            End Get

        End Property


        'Needs to be called from client to explicitly init the Com object in a different thread
        Public Sub Initialize(ByVal GHODObject As Object)
            _GHODObject = GHODObject
            ' The object is stored before the thread starts; each call starts another thread and
            ' returns at once.
            Dim Thread As New Threading.Thread(AddressOf Client.Entry)
            Thread.Start()
        End Sub


    End Class


End Namespace
