' Appends fatal exception reports to error.log in the application's directory. Fatal turns an
' exception into report text through ExceptionInfo.Get and passes it to LogFatalString.
' LogFatalString prefixes the calling class and method name and appends the result to the file.
' The caller is found by walking the stack past every method or type marked with
' LoggerSkipAttribute, which this class itself carries.
Imports System.Text
Imports System.Reflection

Namespace Management
    ''' <summary>
    ''' ファイル（error.log）にログを出力するクラスです
    ''' </summary>
    <LoggerSkip()> _
    Public Class Logger

        ''' <summary>
        ''' 文字列変換に失敗したときの文字列
        ''' </summary>
        Private Const canootConvertString As String = "(Cannot Convert Message To String)"

        ''' <summary>
        ''' 例外情報を出力する
        ''' </summary>
        ''' <param name="exception">例外クラス</param>
        Public Sub Fatal(exception As Exception)
            LogFatalString(ExceptionInfo.[Get](exception))
        End Sub

        ''' <summary>
        ''' 例外情報を出力する
        ''' </summary>
        ''' <param name="exceptionString">例外情報</param>
        Protected Sub LogFatalString(exceptionString As String)
            ' This applies the same CRLF normalization as the report builder, so strings from
            ' other subclass callers also get uniform line ends.
            exceptionString = Replace(exceptionString, vbCrLf, vbLf)
            exceptionString = Replace(exceptionString, vbLf, vbCrLf)

            Dim message1 As StringBuilder = New StringBuilder
            message1.Length = 0
            message1.Append( _
                String.Format("{0} {1}", getClassAndMethodName, "例外を捕捉しました。"))
            ' No separator follows the caller prefix; text from ExceptionInfo.Get begins with a
            ' line break, so the report starts on the next line.
            message1.Append(exceptionString)

            ' With append set to True, the text is added to the end of the file, and the file is
            ' created if it does not exist.
            My.Computer.FileSystem.WriteAllText( _
                My.Application.Info.DirectoryPath + "\error.log", _
                message1.ToString + vbCrLf, True)
        End Sub

        Private Function convertToString(message As Object) As String
            Try
                ' Any failure of ToString, including a Nothing argument, returns the fixed
                ' fallback text instead of throwing.
                Return message.ToString
            Catch ex As Exception
                Return canootConvertString
            End Try
        End Function

        ''' <summary>
        ''' 呼び出し元のクラス名とメソッド名を取得する
        ''' </summary>
        ''' <returns>クラス名.メソッド名</returns>
        Private Function getClassAndMethodName() As String
            Dim st As New StackTrace(False)
            Dim sf As StackFrame = Nothing

            ' Frame 0 is this method, and Logger's own frames carry the attribute through the
            ' class. The first frame whose method and declaring type both lack LoggerSkipAttribute
            ' is taken as the caller; if every frame is marked, sf stays at the last frame.
            For frameIndex As Integer = 0 To st.FrameCount - 1
                sf = st.GetFrame(frameIndex)
                If sf.GetMethod.GetCustomAttributes( _
                     GetType(LoggerSkipAttribute), True).Length = 0 AndAlso _
                  sf.GetMethod.DeclaringType.GetCustomAttributes( _
                     GetType(LoggerSkipAttribute), True).Length = 0 _
                Then
                    Exit For
                End If
            Next


            Dim className As String
            Dim methodName As String

            Try
                className = sf.GetMethod.DeclaringType.Name
            Catch ex As Exception
                className = "(Cannot Get ClassName)"
            End Try

            Try
                methodName = sf.GetMethod.Name
            Catch ex As Exception
                methodName = "(Cannot Get MethodName)"
            End Try

            Return String.Format("{0}.{1}", className, methodName)
        End Function
    End Class

    ''' <summary>
    ''' 呼び出し元クラス名を取得時にスキップするかを制御する属性です
    ''' </summary>
    <AttributeUsage(AttributeTargets.All)> _
    Public Class LoggerSkipAttribute
        Inherits Attribute
    End Class
End Namespace
