' Builds a plain-text crash report for an exception: a block of machine, process and identity
' details, followed by one numbered section for each exception in the InnerException chain. The
' public shared Get is the only entry point. It calls the two private builders through a single
' private instance and joins their output. Each builder returns CRLF-separated text with a tab
' inserted after every line break, so every line after the first is indented.
Imports System.Text
Imports System.Reflection

Namespace Management

    ''' <summary>
    ''' 例外情報を生成するクラスです
    ''' </summary>
    Public Class ExceptionInfo

        ''' <summary>
        ''' インデントに使用する文字列
        ''' </summary>
        Private Const _indent As String = vbTab

        ''' <summary>
        ''' テキスト区切り文字列
        ''' </summary>
        Private Const _textSeparator As String = _
            "*********************************************"

        ''' <summary>
        ''' ExceptionInfo のインスタンスを返します
        ''' </summary>
        Private Shared ReadOnly _instance As ExceptionInfo = _
            New ExceptionInfo()

        ''' <summary>
        ''' コンストラクタ
        ''' </summary>
        ''' <remarks>シングルトン対応のため、コンストラクタを隠蔽します</remarks>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' 例外情報を返します
        ''' </summary>
        ''' <param name="exception">例外クラス</param>
        ''' <returns>例外情報</returns>
        Public Shared Function [Get](exception As Exception) As String
            ' If the exception is Nothing, the chain loop never runs, so the result holds only the
            ' general information block.
            Dim message As StringBuilder = _
                New StringBuilder()
            message.Length = 0
            ' The order is fixed: the environment block comes first, then the exception sections.
            message.Append(_instance.getGeneralInformation())
            message.Append(_instance.getExceptionInformation(exception))
            Return message.ToString
        End Function

        ''' <summary>
        ''' 一般情報を返します
        ''' </summary>
        ''' <returns>一般情報</returns>
        Private Function getGeneralInformation() As String
            Dim message As New StringBuilder
            message.Length = 0
            message.AppendLine()
            message.AppendLine("General Information")
            message.AppendLine(_textSeparator)


            ' Each item is read inside its own Try, so a failure on one value writes a marker for
            ' that item only and the rest of the block is still built; SecurityException is caught
            ' before Exception because the first matching Catch wins.
            message.Append("MachineName: ")
            Try
                message.AppendLine(Environment.MachineName)
            Catch ex As Security.SecurityException
                message.AppendLine("PERMISSION_DENIED")
            Catch ex As Exception
                message.AppendLine("INFOACCESS_EXCEPTION")
            End Try

            message.Append("TimeStamp: ")
            Try
                message.AppendLine(DateTime.Now.ToString)
            Catch ex As Security.SecurityException
                message.AppendLine("PERMISSION_DENIED")
            Catch ex As Exception
                message.AppendLine("INFOACCESS_EXCEPTION")
            End Try

            message.Append("OSInfo: ")
            Try
                message.AppendLine( _
                    String.Format("{0} {1} {2}", _
                        My.Computer.Info.OSFullName, _
                        My.Computer.Info.OSPlatform, _
                        My.Computer.Info.OSVersion))
            Catch ex As Security.SecurityException
                message.AppendLine("PERMISSION_DENIED")
            Catch ex As Exception
                message.AppendLine("INFOACCESS_EXCEPTION")
            End Try


            ' Both byte counts are formatted with group separators, so 8589934592 becomes
            ' 8,589,934,592.
            message.Append("PhysicalMemory (Available / Total): ")
            Try
                message.AppendLine( _
                    String.Format("{0} / {1} Byte", _
                        Format(My.Computer.Info.AvailablePhysicalMemory, "#,##0"), _
                        Format(My.Computer.Info.TotalPhysicalMemory, "#,##0")))
            Catch ex As Security.SecurityException
                message.AppendLine("PERMISSION_DENIED")
            Catch ex As Exception
                message.AppendLine("INFOACCESS_EXCEPTION")
            End Try

            message.Append("FullName: ")
            Try
                message.AppendLine( _
                    Assembly.GetExecutingAssembly.FullName)
            Catch ex As Security.SecurityException
                message.AppendLine("PERMISSION_DENIED")
            Catch ex As Exception
                message.AppendLine("INFOACCESS_EXCEPTION")
            End Try


            message.Append("AppDomainName: ")
            Try
                message.AppendLine( _
                    AppDomain.CurrentDomain.FriendlyName)
            Catch ex As Security.SecurityException
                message.AppendLine("PERMISSION_DENIED")
            Catch ex As Exception
                message.AppendLine("INFOACCESS_EXCEPTION")
            End Try


            ' The thread principal and the Windows account of the process are read separately, and
            ' either one can fail without affecting the other.
            message.Append("ThreadIdentity: ")
            Try
                message.AppendLine( _
                    Threading.Thread.CurrentPrincipal.Identity.Name)
            Catch ex As Security.SecurityException
                message.AppendLine("PERMISSION_DENIED")
            Catch ex As Exception
                message.AppendLine("INFOACCESS_EXCEPTION")
            End Try


            message.Append("WindowsIdentity: ")
            Try
                message.AppendLine( _
                    System.Security.Principal.WindowsIdentity.GetCurrent.Name)
            Catch ex As Security.SecurityException
                message.AppendLine("PERMISSION_DENIED")
            Catch ex As Exception
                message.AppendLine("INFOACCESS_EXCEPTION")
            End Try

            ' A tab is inserted after every CRLF, which indents each line that follows a break;
            ' because the block starts with an empty line, the header and every item end up
            ' indented.
            Return message.Replace(vbCrLf, vbCrLf + _indent).ToString
        End Function

        ''' <summary>
        ''' 例外情報を返します
        ''' </summary>
        ''' <param name="exception">例外クラス</param>
        ''' <returns>例外情報</returns>
        Private Function getExceptionInformation(exception As Exception) As String
            Dim message As StringBuilder = New StringBuilder
            message.Length = 0

            ' ex starts at the passed exception and advances to InnerException until it is
            ' Nothing, numbering the sections 1, 2, 3 and so on, so an exception wrapping one
            ' inner exception yields sections 1) and 2).
            Dim ex As Exception = exception
            Dim indexExpection As Integer = 1

            Do Until ex Is Nothing
                message.AppendLine()
                message.AppendLine( _
                    String.Format("{0}) Exception Information", indexExpection.ToString))
                message.AppendLine(_textSeparator)
                message.AppendLine( _
                    String.Format("Exception Type: {0}", ex.GetType.FullName))

                ' Every public property of the runtime type is dumped by reflection, so derived
                ' exception types also show their extra properties.
                Dim propertyInfoList As PropertyInfo() = ex.GetType.GetProperties

                For Each pi As PropertyInfo In propertyInfoList
                    ' InnerException is skipped because the loop prints it as its own section, and
                    ' StackTrace is skipped because it gets a separate block below.
                    If pi.Name = "InnerException" OrElse _
                         pi.Name = "StackTrace" Then
                        Continue For
                    End If
                    ' A Nothing value prints as NULL; any other value prints in its String.Format
                    ' text form.
                    If pi.GetValue(ex, Nothing) Is Nothing Then
                        message.AppendLine( _
                            String.Format("{0}: NULL", pi.Name))
                    Else
                        message.AppendLine( _
                            String.Format("{0}: {1}", pi.Name, pi.GetValue(ex, Nothing)))
                    End If
                Next pi

                ' The stack trace block is left out when StackTrace is Nothing, as it is for an
                ' exception that was never thrown.
                If ex.StackTrace IsNot Nothing Then
                    message.AppendLine()
                    message.AppendLine("StackTrace Information")
                    message.AppendLine(_textSeparator)
                    message.AppendLine(ex.StackTrace)
                End If

                ex = ex.InnerException
                indexExpection = indexExpection + 1
            Loop

            ' These two replaces first collapse CRLF to LF and then expand every LF to CRLF, so
            ' mixed text such as a\r\nb\nc becomes a\r\nb\r\nc without doubling existing CRs; the
            ' indent replace below depends on every break being CRLF.
            message = message.Replace(vbCrLf, vbLf)
            message = message.Replace(vbLf, vbCrLf)

            Return message.Replace(vbCrLf, vbCrLf + _indent).ToString
        End Function
    End Class
End Namespace
