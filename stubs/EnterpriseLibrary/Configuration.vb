' Stand-in for Microsoft Enterprise Library's configuration types that 002 names (see ExceptionPolicy.vb).

Namespace Microsoft.Practices.EnterpriseLibrary.Common.Configuration

    ''' <summary>Names the configuration data a handler is configured with (a marker: ExceptionPolicy needs no more).</summary>
    <AttributeUsage(AttributeTargets.Class)> Public NotInheritable Class ConfigurationElementTypeAttribute
        Inherits Attribute

        Public Sub New(ByVal configurationType As Type)
        End Sub
    End Class

End Namespace

Namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling.Configuration

    ''' <summary>
    ''' Marks a custom handler: one made with a constructor that takes a NameValueCollection of its
    ''' handler element's attributes.
    ''' </summary>
    Public Class CustomHandlerData
    End Class

    ''' <summary>Hands the "exceptionPolicies" section of the configuration file to ExceptionPolicy as it stands.</summary>
    Public Class ExceptionPoliciesSection
        Implements IConfigurationSectionHandler

        Public Const SectionName As String = "exceptionPolicies"

        Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As XmlNode) As Object Implements IConfigurationSectionHandler.Create
            Return section
        End Function
    End Class

End Namespace
