Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Checks ScheduledReportTask validation rules in memory, without any database.
''' </summary>
Public Class ReportTaskValidationTests
    Private Shared Function NewTask() As ScheduledReportTask
        Dim task As New ScheduledReportTask With {.Name = "Weekly"}
        ' The schedule is named so that its own errors stay out of HasErrors.
        ' ScheduleErrorsAreTheTasksErrors shows that an unnamed schedule makes the task invalid
        ' after Validate.
        task.Schedule.Name = "Weekly schedule"
        Return task
    End Function

    <Fact>
    Public Sub NameLongerThanItsColumnIsAnError()
        Dim task = NewTask()
        ' 256 characters is one over the limit and 255 is accepted.
        task.Name = New String("x"c, 256)
        Assert.True(task.HasErrors)
        task.Name = New String("x"c, 255)
        Assert.False(task.HasErrors)
    End Sub

    <Fact>
    Public Sub EveryRecipientEmailMustBeValid()
        Dim task = NewTask()
        task.RecipientEmails = "ann@example.com;not an address"
        Assert.True(task.HasErrors)
        ' Addresses are separated by semicolons, and a space after the separator is allowed.
        task.RecipientEmails = "ann@example.com; bob@example.org"
        Assert.False(task.HasErrors)
    End Sub

    <Fact>
    Public Sub FileOutputPathMustExistWhenValidated()
        Dim task = NewTask()
        task.FileOutputPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        ' Setting a missing path raises no error by itself. The folder's existence is only checked
        ' when Validate runs.
        Assert.False(task.HasErrors)
        task.Validate()
        Assert.True(task.HasErrors)
        task.FileOutputPath = Path.GetTempPath()
        task.Validate()
        Assert.False(task.HasErrors)
    End Sub

    <Fact>
    Public Sub ScheduleErrorsAreTheTasksErrors()
        ' The schedule is left unnamed here, unlike in NewTask.
        Dim task As New ScheduledReportTask With {.Name = "Weekly"}
        task.Validate()
        Assert.True(task.HasErrors)
    End Sub
End Class

Public Class ReportExcelGeneratorTests
    <Fact>
    Public Sub GenerateFilePathNamesTheFileAfterTheReportAndTheTime()
        Dim generator As New WorkflowReportExcelGenerator(New OnSiteBusinessEntities.ExecutiveWorkflowReport With {.Name = "Weekly: Sales"})
        Dim destination = Path.Combine(Path.GetTempPath(), "reports")
        ' The first argument is the raw generated file, and the result must sit in the destination
        ' folder.
        Dim result = generator.GenerateFilePath(Path.Combine(Path.GetTempPath(), "raw.xlsx"), destination)
        Assert.Equal(destination, Path.GetDirectoryName(result))
        ' The colon is removed from the report name, and the time part is written as HHmmss.
        Assert.Matches("^Weekly Sales - \d{4}-\d{2}-\d{2} \d{6}\.xlsx$", Path.GetFileName(result))
    End Sub

    <Fact>
    Public Sub GenerateFilePathShortensALongNameTo260Characters()
        Dim generator As New WorkflowReportExcelGenerator(New OnSiteBusinessEntities.ExecutiveWorkflowReport With {.Name = New String("r"c, 300)})
        Dim destination = Path.Combine(Path.GetTempPath(), "reports")
        Dim result = generator.GenerateFilePath(Path.Combine(Path.GetTempPath(), "raw.xlsx"), destination)
        Assert.Equal(destination, Path.GetDirectoryName(result))
        ' A 300-character name is cut and marked with "..." so that the whole file name is exactly
        ' 260 characters.
        Assert.Equal(260, Path.GetFileName(result).Length)
        Assert.Matches("^r+\.\.\. - ", Path.GetFileName(result))
    End Sub
End Class

Public Class OssSmtpEmailTests
    Private Shared ReadOnly s_Smtp As New OssSmtpEmail.OssSmtpDetails With {.Host = "127.0.0.1", .PortNumber = 2525, .EnableSsl = False}

    <Fact>
    Public Sub NoSenderThrows()
        Dim email As New OssSmtpEmail With {.Subject = "Report"}
        email.Recipients.Add("ann@example.com")
        ' A null sender throws ArgumentNullException rather than returning False.
        Assert.Throws(Of ArgumentNullException)(Function() email.SendSmtpEmail(s_Smtp, Nothing))
    End Sub

    <Fact>
    Public Sub NoRecipientsReturnsFalse()
        Dim email As New OssSmtpEmail With {.Subject = "Report"}
        ' An empty recipient list gives False instead of an exception.
        Assert.False(email.SendSmtpEmail(s_Smtp, "service@example.com"))
    End Sub

    <Fact>
    Public Sub MissingHostOrPortThrowsBeforeSending()
        Dim email As New OssSmtpEmail With {.Subject = "Report"}
        email.Recipients.Add("ann@example.com")
        Dim sent = False
        AddHandler email.SmtpEmailSent, Sub(s, e) sent = True
        Dim noHost = Assert.ThrowsAny(Of Exception)(Function() email.SendSmtpEmail(New OssSmtpEmail.OssSmtpDetails With {.PortNumber = 25}, "service@example.com"))
        Assert.Equal("Host must be specified to generate a SMTP Client.", noHost.Message)
        Dim noPort = Assert.ThrowsAny(Of Exception)(Function() email.SendSmtpEmail(New OssSmtpEmail.OssSmtpDetails With {.Host = "127.0.0.1"}, "service@example.com"))
        Assert.Equal("Port must be specified to generate a SMTP Client.", noPort.Message)
        ' Neither failed call raised SmtpEmailSent.
        Assert.False(sent)
    End Sub
End Class
