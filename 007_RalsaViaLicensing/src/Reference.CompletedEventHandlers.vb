' Declares completion callback types, each named after an operation of a licensing web service and
' each marked as produced by the System.Web.Services tooling. Every delegate is a Sub taking the
' sender and an event-args object specific to its operation, following the standard .NET event
' pattern. Handlers with these signatures receive the outcome of calls that finish asynchronously.
' Option Strict Off permits late binding and implicit narrowing conversions anywhere in this file.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' The sender is typed as Object, so a handler must cast it before using it as the service object
''' that raised the event.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub AddCustomerCompletedEventHandler(ByVal sender As Object, ByVal e As AddCustomerCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub GetClientLicensesAsStringCompletedEventHandler(ByVal sender As Object, ByVal e As GetClientLicensesAsStringCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub SetClientLicensesFromStringCompletedEventHandler(ByVal sender As Object, ByVal e As SetClientLicensesFromStringCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub GetCompaniesCompletedEventHandler(ByVal sender As Object, ByVal e As GetCompaniesCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub GetInfoFromIDCompletedEventHandler(ByVal sender As Object, ByVal e As GetInfoFromIDCompletedEventArgs)

''' <summary>
''' GetInfoFromKey is also the operation name ActivationPage passes to ServiceRequest1 when it
''' fetches licence details after a valid activation.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub GetInfoFromKeyCompletedEventHandler(ByVal sender As Object, ByVal e As GetInfoFromKeyCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub GetLicenceFilePathCompletedEventHandler(ByVal sender As Object, ByVal e As GetLicenceFilePathCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub UpdateResellerIDCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateResellerIDCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub UpdateSeatsCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateSeatsCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub UpdateSeatsByIDCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateSeatsByIDCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub UpdateCompanyNameCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateCompanyNameCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub UpdateLicenceFilePathCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateLicenceFilePathCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub UpdateTimeOutCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateTimeOutCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub UpdateTimeOutByIDCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateTimeOutByIDCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub RemoveClientLicensesCompletedEventHandler(ByVal sender As Object, ByVal e As RemoveClientLicensesCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub AddNewKeyCompletedEventHandler(ByVal sender As Object, ByVal e As AddNewKeyCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub DeleteKeyCompletedEventHandler(ByVal sender As Object, ByVal e As DeleteKeyCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub OnInstallClientCompletedEventHandler(ByVal sender As Object, ByVal e As OnInstallClientCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub OnUnInstallClientCompletedEventHandler(ByVal sender As Object, ByVal e As OnUnInstallClientCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub OnUnInstallClientWithSerialNumberCompletedEventHandler(ByVal sender As Object, ByVal e As OnUnInstallClientWithSerialNumberCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub AddCustomerFromResellerByIDCompletedEventHandler(ByVal sender As Object, ByVal e As AddCustomerFromResellerByIDCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub AddCustomerFromResellerCompletedEventHandler(ByVal sender As Object, ByVal e As AddCustomerFromResellerCompletedEventArgs)

''' <summary>
''' Activate is also the operation name ActivationPage passes to ServiceRequest1; that call returns
''' a status string such as Valid.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub ActivateCompletedEventHandler(ByVal sender As Object, ByVal e As ActivateCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub ActivateClientCompletedEventHandler(ByVal sender As Object, ByVal e As ActivateClientCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub DeActivateCompletedEventHandler(ByVal sender As Object, ByVal e As DeActivateCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")> _
Public Delegate Sub DeleteCustomerCompletedEventHandler(ByVal sender As Object, ByVal e As DeleteCustomerCompletedEventArgs)
