Imports System.ComponentModel.DataAnnotations

Namespace Management
    ''' <summary>
    ''' Holds six settings. Four string properties carry both a Required and a 100-character length
    ''' attribute, while MaxxIsActivated and DocumentLibraryName carry no validation attributes.
    ''' </summary>
    Public Class ConfigurationSettings
        Inherits MIVETIA.ObjectBase

        ''' <summary>
        ''' Backing fields start as False or String.Empty, so a getter returns Nothing only after a
        ''' setter has been given Nothing.
        ''' </summary>
        Private _maxxIsActivated As Boolean = False
        Private _sharePointURL As String = String.Empty
        Private _tenantName As String = String.Empty
        Private _applicationID As String = String.Empty
        Private _rediretURL As String = String.Empty
        Private _documentLibraryName As String = String.Empty

        Public Property MaxxIsActivated As Boolean
            Get
                Return _maxxIsActivated
            End Get
            Set(value As Boolean)
                ' Every setter writes through the inherited SetProperty rather than assigning the
                ' field directly; new properties should follow the same pattern so they get
                ' whatever the base class does on a change.
                SetProperty(_maxxIsActivated, value)
            End Set
        End Property

        ''' <summary>
        ''' SharePointURLValidation lets an empty value pass. The Required attribute is what rejects
        ''' an empty value.
        ''' </summary>
        <CustomValidation(GetType(ConfigurationSettings), "SharePointURLValidation")>
        <MIVETIA.DataAnnotations.MIVETIARequiredAttribute("SharePoint URL")>
        <MIVETIA.DataAnnotations.MIVETIAStringLengthAttribute(100, "SharePoint URL")>
        Public Property SharePointURL As String
            Get
                Return _sharePointURL
            End Get
            Set(value As String)
                SetProperty(_sharePointURL, value)
            End Set
        End Property

        ''' <summary>
        ''' TenantName is checked only for presence and length; its format is not checked.
        ''' </summary>
        <MIVETIA.DataAnnotations.MIVETIARequiredAttribute("Office 365 Tenant")>
        <MIVETIA.DataAnnotations.MIVETIAStringLengthAttribute(100, "Office 365 Tenant")>
        Public Property TenantName As String
            Get
                Return _tenantName
            End Get
            Set(value As String)
                SetProperty(_tenantName, value)
            End Set
        End Property

        <MIVETIA.DataAnnotations.MIVETIARequiredAttribute("Applikations-ID")>
        <MIVETIA.DataAnnotations.MIVETIAStringLengthAttribute(100, "Applikations-ID")>
        Public Property ApplicationID As String
            Get
                Return _applicationID
            End Get
            Set(value As String)
                SetProperty(_applicationID, value)
            End Set
        End Property

        ''' <summary>
        ''' Unlike SharePointURL, this URL gets no well-formedness or scheme check, so any non-empty
        ''' text up to 100 characters passes.
        ''' </summary>
        <MIVETIA.DataAnnotations.MIVETIARequiredAttribute("Umleitungs-URL")>
        <MIVETIA.DataAnnotations.MIVETIAStringLengthAttribute(100, "Umleitungs-URL")>
        Public Property RediretURL As String
            Get
                Return _rediretURL
            End Get
            Set(value As String)
                SetProperty(_rediretURL, value)
            End Set
        End Property

        ''' <summary>
        ''' No validation attributes are applied here, so any value passes, including an empty one.
        ''' </summary>
        Public Property DocumentLibraryName As String
            Get
                Return _documentLibraryName
            End Get
            Set(value As String)
                SetProperty(_documentLibraryName, value)
            End Set
        End Property

        ''' <summary>
        ''' Signature must stay Shared, take a String and return ValidationResult so that
        ''' CustomValidation on SharePointURL can find it by name.
        ''' </summary>
        Public Shared Function SharePointURLValidation(value As String) As ValidationResult
            If Not String.IsNullOrEmpty(value) AndAlso (Not Uri.IsWellFormedUriString(value, UriKind.Absolute) Or Not value.StartsWith("https://", StringComparison.Ordinal)) Then Return New ValidationResult("SharePoint URL ungültig.")
            Return ValidationResult.Success
        End Function

    End Class
End Namespace
