''' <summary>
''' Holds one process-wide business category, chosen once through Init, and turns it into the names,
''' labels, theme color, cutoff strings and numbers, and master table name the rest of the program
''' reads. Instance throws until Init has run, so Init must be called before any caller touches
''' Instance. Every category-dependent property uses the same Select Case over the stored value,
''' with one branch per enum member and a bare Exception for anything else. Adding an enum member
''' means adding a branch to each of these properties, or that member will throw.
''' </summary>
Public Class JigyoInfo
    ''' <summary>
    ''' Shared slot for the single object; it stays Nothing until the first Init call creates it.
    ''' </summary>
    Private Shared _Instance As JigyoInfo
    ''' <summary>
    ''' A private constructor means Init is the only way an instance comes into being.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Written only inside Init, right after construction, and never changed afterwards.
    ''' </summary>
    Private _JigyoKubun As Enum_JigyoKubun
    Public Shared ReadOnly Property Instance As JigyoInfo
        Get
            ' Read access fails loudly instead of returning Nothing, so a missing Init call shows
            ' up at the first caller.
            If _Instance Is Nothing Then
                Throw New Exception("先にInitメソッドを呼び出してください")
            End If
            Return _Instance
        End Get
    End Property

    ''' <summary>
    ''' Only the first call has any effect; later calls are ignored without error. For example,
    ''' Init(K01乳幼児) followed by Init(K02ひとり親) leaves the category as K01乳幼児. Init also accepts
    ''' values outside the three members, such as CType(4, Enum_JigyoKubun); that call succeeds, and
    ''' the Select Case properties then throw.
    ''' </summary>
    Public Shared Sub Init(value As Enum_JigyoKubun)
        If _Instance Is Nothing Then
            _Instance = New JigyoInfo
            _Instance._JigyoKubun = value
        End If
    End Sub

    Public ReadOnly Property JigyoKubun As Enum_JigyoKubun
        Get
            Return _JigyoKubun
        End Get
    End Property
    ''' <summary>
    ''' Widens the enum to its underlying Integer, so the result is 1, 2 or 3 for the defined
    ''' members, matching the explicit values in Enum_JigyoKubun.
    ''' </summary>
    Public ReadOnly Property 事業区分数値 As Integer
        Get
            Return _JigyoKubun
        End Get
    End Property


    Public ReadOnly Property システム名 As String
        Get
            ' Case Else is reachable only when Init was given a number that matches no member,
            ' because the field cannot change after Init.
            Select Case _JigyoKubun
                Case Enum_JigyoKubun.K01乳幼児
                    Return "乳幼児医療自動償還システム"
                Case Enum_JigyoKubun.K02ひとり親
                    Return "ひとり親家庭等医療費入力システム"
                Case Enum_JigyoKubun.K03重度心障
                    Return "重度心身障害者医療費入力システム"

                Case Else
                    Throw New Exception()
            End Select
        End Get
    End Property
    Public ReadOnly Property FDチェックボタン名 As String
        Get
            ' All three categories currently return the same two-line text, with vbCrLf splitting
            ' it. The separate branches allow one category to differ later without restructuring
            ' the property.
            Select Case _JigyoKubun
                Case Enum_JigyoKubun.K01乳幼児
                    Return "ファイルチェック" & vbCrLf & "(独自作成機関向け)"
                Case Enum_JigyoKubun.K02ひとり親
                    Return "ファイルチェック" & vbCrLf & "(独自作成機関向け)"
                Case Enum_JigyoKubun.K03重度心障
                    Return "ファイルチェック" & vbCrLf & "(独自作成機関向け)"
                Case Else
                    Throw New Exception()
            End Select
        End Get
    End Property
    Public ReadOnly Property テーマカラー As Color
        Get
            ' Each branch builds its Color a different way: from RGB components, from a named
            ' color, and by parsing an HTML hex string with ColorTranslator.
            Select Case _JigyoKubun
                'rgb(255, 192, 192)
                Case Enum_JigyoKubun.K01乳幼児
                    Return Color.FromArgb(255, 192, 192)
                Case Enum_JigyoKubun.K02ひとり親
                    Return Color.DeepSkyBlue
                Case Enum_JigyoKubun.K03重度心障
                    Return System.Drawing.ColorTranslator.FromHtml("#d7e4bd")
                Case Else
                    Throw New Exception()
            End Select
        End Get
    End Property
    Public ReadOnly Property 暗号化ボタン可視化 As Boolean
        Get
            ' Only K03重度心障 returns True; the other two categories hide the button.
            Select Case _JigyoKubun
                '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                '乳幼児
                Case Enum_JigyoKubun.K01乳幼児
                    Return False

                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    'ひとり親
                Case Enum_JigyoKubun.K02ひとり親
                    Return False

                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    '重度心障
                Case Enum_JigyoKubun.K03重度心障
                    Return True

                Case Else
                    Throw New Exception()
            End Select
        End Get
    End Property
    Public ReadOnly Property 請求月チェック年月 As String
        Get
            ' Returns the cutoff as a "year/month" string, which is a different format from the
            ' wording in 請求月チェック文字列.
            Select Case _JigyoKubun
                Case Enum_JigyoKubun.K01乳幼児
                    Return "2007/4"

                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    'ひとり親
                Case Enum_JigyoKubun.K02ひとり親
                    Return "2012/5"

                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    '重度心障
                Case Enum_JigyoKubun.K03重度心障
                    Return "2024/8"

                Case Else
                    Throw New Exception()
            End Select
        End Get
    End Property

    Public ReadOnly Property 請求月チェック文字列 As String
        Get
            Select Case _JigyoKubun
                '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                '乳幼児
                Case Enum_JigyoKubun.K01乳幼児
                    Return "平成19年3月以前"
                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    'ひとり親
                Case Enum_JigyoKubun.K02ひとり親
                    Return "平成24年4月以前"
                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    '重度心障
                Case Enum_JigyoKubun.K03重度心障
                    Return "令和6年7月以前"

                Case Else
                    Throw New Exception()
            End Select
        End Get
    End Property
    Public ReadOnly Property 診療年月チェック和暦数値年月日文字列 As String
        Get
            ' Returns the same strings as 実診療年月チェック和暦数値年月日文字列 for every category.
            Select Case _JigyoKubun
                '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                '乳幼児
                Case Enum_JigyoKubun.K01乳幼児
                    Return "41903"
                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    'ひとり親
                Case Enum_JigyoKubun.K02ひとり親
                    Return "42404"
                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    '重度心障
                Case Enum_JigyoKubun.K03重度心障
                    Return "50607"

                Case Else
                    Throw New Exception()
            End Select
        End Get
    End Property

    Public ReadOnly Property 診療年月チェック文字列全角年号なし As String
        Get
            ' Uses full-width digits; 診療年月チェック文字列半角年号なし derives its half-width form from this
            ' property, so changing the text here also changes that one.
            Select Case _JigyoKubun
                '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                '乳幼児
                Case Enum_JigyoKubun.K01乳幼児
                    Return "１９年２月以前"
                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    'ひとり親
                Case Enum_JigyoKubun.K02ひとり親
                    Return "２４年３月以前"
                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    '重度心障
                Case Enum_JigyoKubun.K03重度心障
                    Return "６年６月以前"

                Case Else
                    Throw New Exception()
            End Select
        End Get
    End Property
    Public ReadOnly Property 診療年月チェック文字列半角年号なし As String
        Get
            ' StrConv with Narrow turns full-width characters into their half-width forms, so
            ' "１９年２月以前" becomes "19年2月以前", with the kanji left as they are. Because this property
            ' calls the full-width one, it throws in exactly the same cases.
            Return StrConv(診療年月チェック文字列全角年号なし, VbStrConv.Narrow)
        End Get
    End Property

    Public ReadOnly Property 実診療年月チェック西暦数値年月日 As Integer
        Get
            ' Returns an eight-digit yyyymmdd Integer, so callers can compare it numerically
            ' against dates in the same form; for example, 20070228 < 20070301.
            Select Case _JigyoKubun
                '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                '乳幼児
                Case Enum_JigyoKubun.K01乳幼児
                    Return 20070301
                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    'ひとり親
                Case Enum_JigyoKubun.K02ひとり親
                    Return 20120401
                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    '重度心障
                Case Enum_JigyoKubun.K03重度心障
                    Return 20240701

                Case Else
                    Throw New Exception()
            End Select
        End Get


    End Property

    Public ReadOnly Property 実診療年月チェック文字列 As String
        Get
            ' These display strings match the month shown in the full-width no-era variants below:
            ' 2月, 3月 and 6月.
            Select Case _JigyoKubun
                '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                '乳幼児
                Case Enum_JigyoKubun.K01乳幼児
                    Return "平成19年2月以前"
                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    'ひとり親
                Case Enum_JigyoKubun.K02ひとり親
                    Return "平成24年3月以前"
                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    '重度心障
                Case Enum_JigyoKubun.K03重度心障
                    Return "令和6年6月以前"
                Case Else
                    Throw New Exception()
            End Select
        End Get
    End Property


    Public ReadOnly Property 実診療年月チェック和暦数値年月日文字列 As String
        Get
            ' Its values match 診療年月チェック和暦数値年月日文字列 exactly. A change to one of these properties
            ' leaves the other unchanged.
            Select Case _JigyoKubun
                '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                '乳幼児
                Case Enum_JigyoKubun.K01乳幼児
                    Return "41903"
                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    'ひとり親
                Case Enum_JigyoKubun.K02ひとり親
                    Return "42404"
                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    '重度心障
                Case Enum_JigyoKubun.K03重度心障
                    Return "50607"
                Case Else
                    Throw New Exception()
            End Select
        End Get
    End Property


    Public ReadOnly Property 実診療年月チェック文字列全角年号なし As String
        Get
            ' Returns the same strings as 診療年月チェック文字列全角年号なし, but unlike that property it has no
            ' half-width counterpart derived from it.
            Select Case _JigyoKubun
                '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                '乳幼児
                Case Enum_JigyoKubun.K01乳幼児
                    Return "１９年２月以前"
                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    'ひとり親
                Case Enum_JigyoKubun.K02ひとり親
                    Return "２４年３月以前"
                    '■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■■
                    '重度心障
                Case Enum_JigyoKubun.K03重度心障
                    Return "６年６月以前"
                Case Else
                    Throw New Exception()

            End Select
        End Get
    End Property


    Public ReadOnly Property 入力画面受給者番号文字列 As String
        Get
            ' K02ひとり親 and K03重度心障 embed vbCrLf, so their labels show on two lines; the K01乳幼児
            ' label stays on one line.
            Select Case _JigyoKubun
                Case Enum_JigyoKubun.K01乳幼児
                    Return "乳幼児資格証受給者番号"
                Case Enum_JigyoKubun.K02ひとり親
                    Return "ひとり親家庭等医療費" & vbCrLf & "受給者番号"
                Case Enum_JigyoKubun.K03重度心障
                    Return "重度心障医療費" & vbCrLf & "受給者番号"

                Case Else
                    Throw New Exception()
            End Select
        End Get
    End Property


    Public ReadOnly Property 帳票受給受付文字列 As String
        Get
            Select Case _JigyoKubun
                Case Enum_JigyoKubun.K01乳幼児
                    Return "乳幼児資格証受給受付"
                Case Enum_JigyoKubun.K02ひとり親
                    Return "ひとり親資格証受給受付"

                Case Enum_JigyoKubun.K03重度心障
                    Return "重度心障資格証受給受付"

                Case Else
                    Throw New Exception()
            End Select
        End Get
    End Property


    Public ReadOnly Property エラーログ文字列 As String
        Get
            ' This is the category text used in error log output; it differs from both システム名 and
            ' 帳票受給受付文字列.
            Select Case _JigyoKubun
                Case Enum_JigyoKubun.K01乳幼児
                    Return "乳幼児医療"
                Case Enum_JigyoKubun.K02ひとり親
                    Return "ひとり親家庭等医療"
                Case Enum_JigyoKubun.K03重度心障
                    Return "重度心障医療費"

                Case Else
                    Throw New Exception()
            End Select

        End Get
    End Property

    Public ReadOnly Property 生年月日元号マスタ As String
        Get
            ' Returns a table name rather than display text. K02ひとり親 and K03重度心障 share the same
            ' birth-date era table, and K01乳幼児 uses a different one.
            Select Case _JigyoKubun
                Case Enum_JigyoKubun.K01乳幼児
                    Return "T_元号"

                Case Enum_JigyoKubun.K02ひとり親
                    Return "T_元号_生年月日"
                Case Enum_JigyoKubun.K03重度心障
                    Return "T_元号_生年月日"


                Case Else
                    Throw New Exception()
            End Select
        End Get
    End Property
    ''' <summary>
    ''' The explicit numbers 1 to 3 are the values 事業区分数値 exposes. Renumbering these members changes
    ''' what that property returns.
    ''' </summary>
    Public Enum Enum_JigyoKubun
        K01乳幼児 = 1
        K02ひとり親 = 2
        K03重度心障 = 3
    End Enum
End Class
