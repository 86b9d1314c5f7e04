' Defines the General-domain email options code and makes sure the code and its properties exist
' in the service database. EnsureEmailOptionsExist creates the code first and then its two text
' properties, so the properties are only added once their code exists. GetCode fetches the code
' for the same domain and value through a service provider. Option Compare Text makes string
' comparisons in this file case-insensitive.
Option Compare Text

Imports System.Data.SqlClient

Partial Class OnSiteServiceBusinessEntityBase

    Public Structure EmailOptions

        Friend Const EmailOptionsCodeDomain As OnSiteServiceDomainEnum = OnSiteServiceDomainEnum.General
        Friend Const EmailOptionsCodeValue As Int32 = OnSiteServiceGeneralDomainEnum.EmailOptions

        Public Shared Sub EnsureEmailOptionsExist(serviceSqlConn As SqlConnection,
                                                  Optional serviceSqlTrans As SqlTransaction = Nothing)
            EnsureOptionCodeExists(serviceSqlConn,
                                   Nothing,
                                   EmailOptionsCodeDomain,
                                   EmailOptionsCodeValue,
                                   "Email Options",
                                   serviceSqlTrans)

            ' Text1 is created with an empty default.
            EnsureOptionCodePropertyExists(serviceSqlConn, Nothing, EmailOptionsCodeDomain, EmailOptionsCodeValue, Code.PropertyNames.Text1, "Last Checked", "Last accessed check", "",
                                         BusinessDomainPropertyDataTypeEnum.TextValue,
                                         serviceSqlTrans)

            ' Text2 stores the retry count as text with a default of "3"; its description sets out
            ' up to 3 retries, at 10 minutes, 1 hour and the next day.
            EnsureOptionCodePropertyExists(serviceSqlConn, Nothing, EmailOptionsCodeDomain, EmailOptionsCodeValue, Code.PropertyNames.Text2, "Retry Attempts", "0 - 3 retries are attempted, the first retry is after 10 minutes, second is after 1 hour, third is after the next day", "3",
                                         BusinessDomainPropertyDataTypeEnum.TextValue,
                                         serviceSqlTrans)

        End Sub

        Public Shared Function GetCode(ByVal situationAwareServiceProvider As IServiceProvider) As Code
            Return BusinessEntityOptions.GetOptionsCode(situationAwareServiceProvider, EmailOptionsCodeDomain, EmailOptionsCodeValue)
        End Function

    End Structure

End Class
