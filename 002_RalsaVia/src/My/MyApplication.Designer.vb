Option Strict On
Option Explicit On

Imports System.Threading
Imports System.Xml
Imports System.IO


Namespace My

    Partial Class MyApplication

        Public Function AppDomain_AssemblyResolve(ByVal sender As Object, ByVal e As ResolveEventArgs) As System.Reflection.Assembly
            Try
                Dim assemblyPath As String = Path.Combine(Path.GetDirectoryName(Windows.Forms.Application.ExecutablePath), "ext\" & e.Name.Split(","c)(0) & ".dll")
                If File.Exists(assemblyPath) Then Return System.Reflection.Assembly.LoadFrom(assemblyPath)
                assemblyPath = Path.Combine(Path.GetDirectoryName(Windows.Forms.Application.ExecutablePath), "ext\" & e.Name.Split(","c)(0) & ".exe")
                If File.Exists(assemblyPath) Then Return System.Reflection.Assembly.LoadFrom(assemblyPath)
                If e.Name.ToLower.StartsWith("shared,") Then
                    assemblyPath = Path.Combine(Path.GetDirectoryName(Windows.Forms.Application.ExecutablePath), "RalsaVia.Live.Core.dll")
                    If File.Exists(assemblyPath) Then Return System.Reflection.Assembly.LoadFrom(assemblyPath)
                End If
            Catch
            End Try

            Return Nothing
        End Function

        Public Sub AppDomain_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
            Try
                Try
                    RalsaVia.Forms.frmTooltip.frmAssessmentChild.SaveBackup()
                Catch
                End Try

                Dim fileName As String = Path.Combine(Path.GetDirectoryName(Windows.Forms.Application.ExecutablePath), "GHOD.log")

                Dim xdExc As New XmlDocument
                xdExc.XmlResolver = Nothing
                If Not File.Exists(fileName) Then
                    File.Create(fileName).Close()
                Else
                    Try
                        xdExc.Load(fileName)
                    Catch

                    End Try
                End If
                If xdExc.DocumentElement Is Nothing Then
                    Dim xnRoot As XmlNode = xdExc.CreateElement("Root")
                    xdExc.AppendChild(xnRoot)
                End If
                Dim xnExc As XmlNode = xdExc.CreateElement("Exception")
                xdExc.DocumentElement.AppendChild(xnExc)

                Dim xnUser As XmlAttribute = xdExc.CreateAttribute("User")
                xnExc.Attributes.Append(xnUser)
                xnUser.Value = Xml.XmlConvert.EncodeName(My.User.Name)

                Dim xnTime As XmlAttribute = xdExc.CreateAttribute("Time")
                xnExc.Attributes.Append(xnTime)
                xnTime.Value = Xml.XmlConvert.EncodeName(Now.ToString)

                Dim xnText As XmlText = xdExc.CreateTextNode(e.ExceptionObject.ToString)
                xnExc.AppendChild(xnText)
                Try
                    xdExc.Save(fileName)
                Catch
                End Try
            Catch ex As Exception
            End Try
        End Sub

        Public Sub Application_ThreadException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
            Try
                Try
                    RalsaVia.Forms.frmTooltip.frmAssessmentChild.SaveBackup()
                Catch
                End Try

                Dim fileName As String = Path.Combine(Path.GetDirectoryName(Windows.Forms.Application.ExecutablePath), "GHOD.log")

                Dim xdExc As New XmlDocument
                xdExc.XmlResolver = Nothing
                If Not File.Exists(fileName) Then
                    File.Create(fileName).Close()
                Else
                    Try
                        xdExc.Load(fileName)
                    Catch

                    End Try
                End If
                If xdExc.DocumentElement Is Nothing Then
                    Dim xnRoot As XmlNode = xdExc.CreateElement("Root")
                    xdExc.AppendChild(xnRoot)
                End If
                Dim xnExc As XmlNode = xdExc.CreateElement("Exception")
                xdExc.DocumentElement.AppendChild(xnExc)

                Dim xnUser As XmlAttribute = xdExc.CreateAttribute("User")
                xnExc.Attributes.Append(xnUser)
                xnUser.Value = Xml.XmlConvert.EncodeName(My.User.Name)

                Dim xnTime As XmlAttribute = xdExc.CreateAttribute("Time")
                xnExc.Attributes.Append(xnTime)
                xnTime.Value = Xml.XmlConvert.EncodeName(Now.ToString)

                Dim xnText As XmlText = xdExc.CreateTextNode(e.Exception.ToString)
                xnExc.AppendChild(xnText)
                Try
                    xdExc.Save(fileName)
                Catch
                End Try
            Catch ex As Exception
            End Try
        End Sub

    End Class

End Namespace
