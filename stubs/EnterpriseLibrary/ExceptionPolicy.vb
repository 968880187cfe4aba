' Stand-in for Microsoft Enterprise Library's exception handling block, which no registry serves:
' only the members that 002 calls. Policies are read from the running program's configuration
' file, section "exceptionPolicies" (README, Stand-ins, shows its form).
Imports Microsoft.Practices.EnterpriseLibrary.ExceptionHandling.Configuration

Namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling

    ''' <summary>A handler that a policy runs on an exception; it returns the exception to hand on.</summary>
    Public Interface IExceptionHandler
        Function HandleException(ByVal exception As Exception, ByVal handlingInstanceId As Guid) As Exception
    End Interface

    Public NotInheritable Class ExceptionPolicy

        ''' <summary>
        ''' Runs the named policy's handlers for the exception's type (or its nearest base type that
        ''' the policy names). Returns True when a rethrow is recommended: the entry's
        ''' postHandlingAction is NotifyRethrow, or the policy has no entry for the exception.
        ''' </summary>
        Public Shared Function HandleException(ByVal exceptionToHandle As Exception, ByVal policyName As String) As Boolean
            Dim section As XmlNode = CType(ConfigurationManager.GetSection(ExceptionPoliciesSection.SectionName), XmlNode)
            If section IsNot Nothing Then
                For Each policy As XmlElement In section.SelectNodes("policy")
                    If policy.GetAttribute("name") = policyName Then Return HandleWith(policy, exceptionToHandle)
                Next
            End If
            Throw New ConfigurationErrorsException("The exception policy '" & policyName & "' is not configured.")
        End Function

        Private Shared Function HandleWith(ByVal policy As XmlElement, ByVal exceptionToHandle As Exception) As Boolean
            Dim t As Type = exceptionToHandle.GetType()
            Do While t IsNot Nothing
                For Each entry As XmlElement In policy.SelectNodes("exception")
                    If Type.GetType(entry.GetAttribute("type"), True) Is t Then Return RunHandlers(entry, exceptionToHandle)
                Next
                t = t.BaseType
            Loop
            Return True
        End Function

        Private Shared Function RunHandlers(ByVal entry As XmlElement, ByVal exceptionToHandle As Exception) As Boolean
            Dim handlingInstanceId As Guid = Guid.NewGuid()
            Dim current As Exception = exceptionToHandle
            For Each handlerEntry As XmlElement In entry.SelectNodes("handler")
                ' Custom handlers (CustomHandlerData) are made with their NameValueCollection constructor.
                Dim settings As New NameValueCollection
                For Each attribute As XmlAttribute In handlerEntry.Attributes
                    settings.Add(attribute.Name, attribute.Value)
                Next
                Dim handler As IExceptionHandler = CType(Activator.CreateInstance(Type.GetType(handlerEntry.GetAttribute("type"), True), settings), IExceptionHandler)
                current = handler.HandleException(current, handlingInstanceId)
            Next
            Return entry.GetAttribute("postHandlingAction") = "NotifyRethrow"
        End Function

        Private Sub New()
        End Sub
    End Class

End Namespace
