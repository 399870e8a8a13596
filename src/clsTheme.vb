' Holds the application's color palette as public brush and color fields, lets a caller switch
' among five fixed palettes, and publishes the result into the WPF application resource dictionary
' under fixed keys. Each theme setter first records SelectedTheme, then overwrites some of the
' fields, then calls SetThemeResources. SetThemeResources reads SelectedTheme to pick the corner
' radius and assigns the current field objects to Application.Current.Resources: brushes through
' the default Resource property, and colors, opacity, transparency and radius directly. A field
' that a setter leaves alone keeps the value from whatever theme ran before, so the published
' result can depend on the order of theme switches. LighterColorOf, DarkerColorOf and HTMLColor
' derive new values from a brush without changing the fields.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Color

Public Class clsTheme

    ''' <summary>
    ''' Records which palette was applied last; SetThemeResources only separates Windows11 and
    ''' Windows11Dark from the other three, for the corner radius.
    ''' </summary>
    Public Enum ThemeStyle
        Light = 0
        Dark = 1
        Blue = 2
        Windows11 = 3
        Windows11Dark = 4

    End Enum

    ''' <summary>
    ''' Starting palette used until a theme setter runs. No setter reassigns PurpleBrush,
    ''' YellowBrush, BlackBrush, BlueBrush, GrayBrush, YellowDarkBrush or YellowLightBrush, so the
    ''' resources published from them keep these colors in every theme.
    ''' </summary>
    Public PurpleBrush As New SolidColorBrush(Colors.Purple)
    Public RedBrush As New SolidColorBrush(FromArgb(255, 233, 0, 27))
    Public GreenBrush As New SolidColorBrush(FromArgb(255, 118, 183, 42))
    Public YellowBrush As New SolidColorBrush(FromArgb(255, 249, 206, 21))
    Public BlackBrush As New SolidColorBrush(FromArgb(255, 33, 33, 33))
    Public BlueBrush As New SolidColorBrush(FromArgb(255, 63, 72, 127))
    Public GrayBrush As New SolidColorBrush(Colors.Gray)
    Public IconForegroundBrush As New SolidColorBrush(FromArgb(255, 114, 114, 114))
    Public YellowDarkBrush As New SolidColorBrush(FromArgb(255, 255, 204, 0))
    Public YellowLightBrush As New SolidColorBrush(FromArgb(255, 255, 223, 102))
    ''' <summary>
    ''' Holds this initial value only until the first SetThemeResources call, which ends by
    ''' replacing it with a darkened copy of GreenBrush.
    ''' </summary>
    Public GreenDarkBrush As New SolidColorBrush(FromArgb(255, 3, 156, 35))

    ''' <summary>
    ''' Color twin of SeparatorBrushLight. Only the two Windows 11 setters rebuild
    ''' SeparatorBrushLight from it, and it is not published as a resource itself.
    ''' </summary>
    Public SeparatorColorLight As Color = FromArgb(255, 237, 239, 244)
    Public SeparatorBrush As New SolidColorBrush(FromArgb(255, 192, 220, 230))
    Public SeparatorBrushLight As New SolidColorBrush(FromArgb(255, 237, 239, 244))
    Public SeparatorBrushGrey As New SolidColorBrush(FromArgb(255, 225, 225, 225))

    Public TitleBackgroundBrush As New SolidColorBrush(FromArgb(255, 63, 72, 127))
    Public TitleForegroundBrush As New SolidColorBrush(Colors.WhiteSmoke)
    Public ToolbarBackgroundBrush As New SolidColorBrush(FromArgb(255, 41, 56, 79))
    Public ToolbarForegroundBrush As New SolidColorBrush(Colors.WhiteSmoke)
    Public TitleButtonHoverBrush As New SolidColorBrush(FromArgb(255, 56, 64, 112))
    Public ExplorerBackgroundBrush As New SolidColorBrush(FromArgb(255, 238, 238, 242))

    ''' <summary>
    ''' Declared above BackgroundDarkestBrush because field initializers run in textual order; moved
    ''' below it, that brush would be built from an unset default Color.
    ''' </summary>
    Public BackgroundDarkestColor As Color = FromArgb(255, 30, 30, 30)
    Public BackgroundFormBrush As New SolidColorBrush(FromArgb(255, 63, 72, 127))
    Public BackgroundBrush As New SolidColorBrush(FromArgb(255, 62, 62, 64))
    Public BackgroundDarkerBrush As New SolidColorBrush(FromArgb(255, 37, 37, 38))
    Public BackgroundDarkestBrush As New SolidColorBrush(BackgroundDarkestColor)

    ''' <summary>
    ''' The setters swap these four chat brushes, but SetThemeResources does not publish them, so
    ''' they are reached only through these fields.
    ''' </summary>
    Public ChatBackgroundSent As New SolidColorBrush(FromArgb(255, 60, 61, 99))
    Public ChatBackgroundReceived As New SolidColorBrush(FromArgb(255, 64, 64, 69))
    Public ChatBackgroundError As New SolidColorBrush(Colors.LightCoral)
    Public ChatBackgroundNotification As New SolidColorBrush(Colors.LightGreen)

    ''' <summary>
    ''' Published as Color values, not brushes, under ThemeGridHover and ThemeGridSelected.
    ''' </summary>
    Public GridHoverColor As Color = FromArgb(255, 230, 242, 250)
    Public GridSelectedColor As Color = FromArgb(255, 205, 230, 247)

    Public HoverBrush As New SolidColorBrush(FromArgb(255, 76, 81, 156))
    Public HoverDarkBrush As New SolidColorBrush(FromArgb(255, 63, 63, 65))
    Public SelectedBrush As New SolidColorBrush(FromArgb(255, 0, 122, 204))
    Public SelectedDarkBrush As New SolidColorBrush(FromArgb(255, 37, 37, 38))

    Public TextBrush As New SolidColorBrush(FromArgb(255, 22, 35, 58))
    Public TextGrayBrush As New SolidColorBrush(FromArgb(255, 82, 92, 109))

    Public TextLighterBrush As New SolidColorBrush(FromArgb(255, 82, 92, 109))
    Public TextSelectedBrush As New SolidColorBrush(FromArgb(255, 82, 92, 109))

    Public BlockSelectedBrush As New SolidColorBrush(FromArgb(255, 63, 72, 127))
    Public BlockSelectedTextBrush As New SolidColorBrush(Colors.White)
    Public BlockHoverBrush As New SolidColorBrush(FromArgb(255, 119, 121, 191))
    Public BlockHoverTextBrush As New SolidColorBrush(Colors.Black)
    Public BlockBackgroundBrush As New SolidColorBrush(Colors.White)

    ''' <summary>
    ''' No theme setter changes this brush and it is not published; AssignToColor exposes its color.
    ''' </summary>
    Public AssignToBrush As New SolidColorBrush(Colors.Blue)

    Public MessageBarBackgroundBrush As New SolidColorBrush(FromArgb(255, 209, 212, 219))

    Public TransparentBrush As New SolidColorBrush(Colors.Transparent)
    Public WhiteSmokeBrush As New SolidColorBrush(Colors.WhiteSmoke)
    Public WhiteBrush As New SolidColorBrush(Colors.White)

    Private ReadOnly CurrentChatFontName As String = "Segoe UI"
    Private ReadOnly CurrentChatFontFamiliy As New FontFamily(CurrentChatFontName)

    ''' <summary>
    ''' Fixed values written to the Opacity and Transparent resources on every SetThemeResources
    ''' call. Being ReadOnly, they can only be set here or in a constructor.
    ''' </summary>
    Private ReadOnly blnTransparent As Boolean = False
    Private ReadOnly dblOpacity As Double = 1

    ''' <summary>
    ''' Holds Light, the enum's zero value, until a setter runs. Each setter assigns it first so
    ''' that SetThemeResources picks the matching corner radius.
    ''' </summary>
    Public SelectedTheme As ThemeStyle

    ''' <summary>
    ''' Light palette. BlockHoverBrush and the two toolbar brushes are aliased to other fields
    ''' instead of getting new brushes. Each aliased pair therefore publishes one shared object, and
    ''' changing that object's Color shows under both keys.
    ''' </summary>
    Public Sub SetLightTheme()

        ' A failing assignment is skipped and the rest still run. An exception raised inside
        ' SetThemeResources also returns here, which leaves that method's remaining resource
        ' writes undone.
        On Error Resume Next

        SelectedTheme = ThemeStyle.Light

        ' Set before the BackgroundDarkestBrush line that copies it; this Color is also published
        ' by itself as ThemeDarkest.
        BackgroundDarkestColor = FromArgb(255, 255, 255, 255)
        BackgroundBrush = New SolidColorBrush(FromArgb(255, 238, 238, 242))

        BackgroundDarkerBrush = New SolidColorBrush(FromArgb(255, 245, 245, 247))
        BackgroundDarkestBrush = New SolidColorBrush(BackgroundDarkestColor)
        BackgroundFormBrush = New SolidColorBrush(FromArgb(255, 238, 238, 242))
        SeparatorBrush = New SolidColorBrush(FromArgb(255, 204, 206, 219))
        SeparatorBrushGrey = New SolidColorBrush(FromArgb(255, 230, 231, 232))
        SeparatorBrushLight = New SolidColorBrush(FromArgb(255, 204, 206, 219))

        TitleButtonHoverBrush = New SolidColorBrush(FromArgb(255, 119, 121, 191))
        TitleBackgroundBrush = New SolidColorBrush(FromArgb(255, 238, 238, 242))
        TitleForegroundBrush = New SolidColorBrush(FromArgb(255, 30, 30, 30))

        HoverBrush = New SolidColorBrush(FromArgb(255, 201, 222, 245))
        HoverDarkBrush = New SolidColorBrush(FromArgb(255, 28, 151, 234))

        SelectedBrush = New SolidColorBrush(FromArgb(255, 0, 122, 204))
        SelectedDarkBrush = New SolidColorBrush(FromArgb(255, 204, 206, 219))


        TextBrush = New SolidColorBrush(FromArgb(255, 64, 64, 64))
        TextGrayBrush = New SolidColorBrush(FromArgb(255, 130, 130, 144))
        TextLighterBrush = New SolidColorBrush(FromArgb(255, 30, 30, 30))

        ExplorerBackgroundBrush = New SolidColorBrush(FromArgb(255, 230, 231, 232))
        TextSelectedBrush = New SolidColorBrush(FromArgb(255, 255, 255, 255))

        MessageBarBackgroundBrush = New SolidColorBrush(FromArgb(255, 0, 122, 204))


        ChatBackgroundSent = New SolidColorBrush(FromArgb(255, 221, 222, 239))
        ChatBackgroundReceived = New SolidColorBrush(FromArgb(255, 248, 249, 251))
        ChatBackgroundError = New SolidColorBrush(Colors.LightCoral)
        ChatBackgroundNotification = New SolidColorBrush(Colors.LightGreen)
        RedBrush = New SolidColorBrush(FromArgb(255, 233, 0, 27))
        GreenBrush = New SolidColorBrush(FromArgb(255, 118, 183, 42))

        GridHoverColor = FromArgb(255, 230, 242, 250)
        GridSelectedColor = FromArgb(255, 205, 230, 247)

        BlockSelectedBrush = New SolidColorBrush(FromArgb(255, 0, 122, 204))
        ' Must come after the HoverBrush line above. Placed earlier, it would alias the previous
        ' theme's hover brush instead of this one.
        BlockHoverBrush = HoverBrush
        BlockHoverTextBrush = New SolidColorBrush(Colors.Black)

        BlockBackgroundBrush = New SolidColorBrush(Colors.White)

        ' Placed after the title and text brushes are set, so the toolbar shares this theme's
        ' objects rather than the previous theme's.
        ToolbarBackgroundBrush = TitleBackgroundBrush
        ToolbarForegroundBrush = TextLighterBrush

        ' Publishes the fields just set. Anything this method does not assign, such as
        ' GreenDarkBrush or the fixed brushes, goes out as it was before.
        SetThemeResources()

    End Sub

    ''' <summary>
    ''' Blue palette. Unlike the other setters, it gives the toolbar and BlockHoverBrush brushes of
    ''' their own instead of aliasing other fields.
    ''' </summary>
    Public Sub SetBlueTheme()

        ' A failing statement is skipped and the rest still run.
        On Error Resume Next

        SelectedTheme = ThemeStyle.Blue

        BackgroundDarkestColor = FromArgb(255, 255, 255, 255)

        ' blue theme
        BackgroundBrush = New SolidColorBrush(FromArgb(255, 93, 107, 153))

        BackgroundDarkerBrush = New SolidColorBrush(FromArgb(255, 247, 249, 254))
        BackgroundDarkestBrush = New SolidColorBrush(BackgroundDarkestColor)
        BackgroundFormBrush = New SolidColorBrush(FromArgb(255, 204, 213, 240))
        SeparatorBrush = New SolidColorBrush(FromArgb(255, 93, 107, 153))
        SeparatorBrushGrey = New SolidColorBrush(FromArgb(255, 230, 231, 232))
        SeparatorBrushLight = New SolidColorBrush(FromArgb(255, 215, 228, 255))

        TitleButtonHoverBrush = New SolidColorBrush(FromArgb(255, 63, 72, 127))
        TitleBackgroundBrush = New SolidColorBrush(FromArgb(255, 93, 107, 153))
        TitleForegroundBrush = New SolidColorBrush(FromArgb(255, 30, 30, 30))

        HoverBrush = New SolidColorBrush(FromArgb(255, 236, 244, 255))
        HoverDarkBrush = New SolidColorBrush(FromArgb(255, 217, 224, 248))

        SelectedBrush = New SolidColorBrush(FromArgb(255, 245, 204, 132))
        SelectedDarkBrush = New SolidColorBrush(FromArgb(255, 142, 155, 188))


        TextBrush = New SolidColorBrush(FromArgb(255, 64, 64, 64))
        TextGrayBrush = New SolidColorBrush(FromArgb(255, 130, 130, 144))
        TextLighterBrush = New SolidColorBrush(FromArgb(255, 30, 30, 30))

        ExplorerBackgroundBrush = New SolidColorBrush(FromArgb(255, 245, 245, 247))
        TextSelectedBrush = New SolidColorBrush(FromArgb(255, 255, 255, 255))

        MessageBarBackgroundBrush = New SolidColorBrush(FromArgb(255, 64, 80, 141))


        ChatBackgroundSent = New SolidColorBrush(FromArgb(255, 221, 222, 239))
        ChatBackgroundReceived = New SolidColorBrush(FromArgb(255, 248, 249, 251))
        ChatBackgroundError = New SolidColorBrush(Colors.LightCoral)
        ChatBackgroundNotification = New SolidColorBrush(Colors.LightGreen)
        RedBrush = New SolidColorBrush(FromArgb(255, 233, 0, 27))
        GreenBrush = New SolidColorBrush(FromArgb(255, 118, 183, 42))

        GridHoverColor = FromArgb(255, 230, 231, 239)
        GridSelectedColor = FromArgb(255, 196, 213, 255)

        BlockSelectedBrush = New SolidColorBrush(FromArgb(255, 63, 72, 127))

        BlockHoverBrush = New SolidColorBrush(FromArgb(255, 119, 121, 191))
        BlockHoverTextBrush = New SolidColorBrush(Colors.WhiteSmoke)

        BlockBackgroundBrush = New SolidColorBrush(Colors.White)

        ' New objects with the same colors as the initial toolbar fields. Because they are
        ' separate brushes, the title and the toolbar can be changed independently.
        ToolbarBackgroundBrush = New SolidColorBrush(FromArgb(255, 41, 56, 79))
        ToolbarForegroundBrush = New SolidColorBrush(Colors.WhiteSmoke)


        SetThemeResources()

    End Sub

    ''' <summary>
    ''' Dark palette guarded by Try/Catch instead of On Error Resume Next. The first exception
    ''' abandons every later assignment and the SetThemeResources call, and it is discarded, so
    ''' SelectedTheme can read Dark while other fields still hold the old theme. GreenBrush is not
    ''' assigned here, so it keeps the previous theme's green, and GreenDarkBrush is derived from
    ''' that.
    ''' </summary>
    Public Sub SetDarkTheme()

        Try

            SelectedTheme = ThemeStyle.Dark

            BackgroundDarkestColor = FromArgb(255, 30, 30, 30)

            ' ACTUAL DARK THEME
            BackgroundBrush = New SolidColorBrush(FromArgb(255, 62, 62, 64))

            BackgroundDarkerBrush = New SolidColorBrush(FromArgb(255, 37, 37, 38))
            BackgroundDarkestBrush = New SolidColorBrush(BackgroundDarkestColor)


            BackgroundFormBrush = New SolidColorBrush(FromArgb(255, 45, 45, 48))
            SeparatorBrush = New SolidColorBrush(FromArgb(255, 70, 70, 74))
            SeparatorBrushGrey = New SolidColorBrush(FromArgb(255, 70, 70, 70))
            SeparatorBrushLight = New SolidColorBrush(FromArgb(255, 63, 63, 70))

            ExplorerBackgroundBrush = New SolidColorBrush(FromArgb(255, 63, 63, 70))

            TitleButtonHoverBrush = New SolidColorBrush(FromArgb(255, 63, 63, 70))
            TitleBackgroundBrush = New SolidColorBrush(FromArgb(255, 45, 45, 48))
            TitleForegroundBrush = New SolidColorBrush(Colors.WhiteSmoke)

            HoverBrush = New SolidColorBrush(FromArgb(255, 62, 62, 64))
            HoverDarkBrush = New SolidColorBrush(FromArgb(255, 30, 30, 30))

            SelectedBrush = New SolidColorBrush(FromArgb(255, 159, 164, 254))
            SelectedDarkBrush = New SolidColorBrush(FromArgb(255, 80, 80, 80))


            TextBrush = New SolidColorBrush(FromArgb(255, 255, 255, 255))

            TextGrayBrush = New SolidColorBrush(FromArgb(255, 164, 164, 166))
            TextLighterBrush = New SolidColorBrush(FromArgb(255, 203, 202, 204))

            TextSelectedBrush = New SolidColorBrush(Colors.WhiteSmoke)

            MessageBarBackgroundBrush = New SolidColorBrush(Colors.Black)

            ChatBackgroundSent = New SolidColorBrush(FromArgb(255, 60, 61, 99))
            ChatBackgroundReceived = New SolidColorBrush(FromArgb(255, 64, 64, 69))
            ChatBackgroundNotification = New SolidColorBrush(FromArgb(255, 88, 114, 83))
            ChatBackgroundError = New SolidColorBrush(FromArgb(255, 143, 51, 48))

            RedBrush = New SolidColorBrush(FromArgb(255, 231, 71, 71))

            BlockSelectedBrush = New SolidColorBrush(FromArgb(255, 59, 61, 106))
            BlockHoverBrush = New SolidColorBrush(FromArgb(255, 63, 63, 64))
            BlockHoverTextBrush = New SolidColorBrush(Colors.White)
            ' Shares the TitleBackgroundBrush object set above, as does the toolbar background
            ' below. ThemeBlockBackground, ThemeTitleBackground and ThemeToolbarBackground
            ' therefore all publish the same brush.
            BlockBackgroundBrush = TitleBackgroundBrush

            ToolbarBackgroundBrush = TitleBackgroundBrush
            ToolbarForegroundBrush = TextLighterBrush

            GridHoverColor = FromArgb(255, 230, 231, 239)
            GridSelectedColor = FromArgb(255, 63, 63, 64)

            SetThemeResources()

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Windows 11 dark palette; SelectedTheme Windows11Dark gives a corner radius of 4.
    ''' MessageBarBackgroundBrush is not assigned, so ThemeMessageBarBackground keeps the previous
    ''' theme's value.
    ''' </summary>
    Public Sub SetWindows11DarkTheme()

        On Error Resume Next

        SelectedTheme = ThemeStyle.Windows11Dark

        ' Set before the BackgroundDarkestBrush line that copies it.
        BackgroundDarkestColor = FromArgb(255, 28, 28, 28)

        ' ACTUAL WINDOWS 11 DARK THEME
        BackgroundBrush = New SolidColorBrush(FromArgb(255, 28, 28, 28))
        BackgroundFormBrush = New SolidColorBrush(FromArgb(255, 28, 28, 28))

        TitleBackgroundBrush = New SolidColorBrush(FromArgb(255, 28, 28, 28))

        ExplorerBackgroundBrush = New SolidColorBrush(FromArgb(255, 28, 28, 28))


        BackgroundDarkerBrush = New SolidColorBrush(FromArgb(255, 39, 39, 39))
        BackgroundDarkestBrush = New SolidColorBrush(BackgroundDarkestColor)

        ' Assigned before SeparatorBrushLight so the brush built from it uses this theme's value,
        ' not the previous one.
        SeparatorColorLight = FromArgb(255, 64, 64, 64)
        SeparatorBrush = New SolidColorBrush(FromArgb(255, 64, 64, 64))
        SeparatorBrushGrey = New SolidColorBrush(FromArgb(255, 76, 76, 76))
        SeparatorBrushLight = New SolidColorBrush(SeparatorColorLight)

        TitleButtonHoverBrush = New SolidColorBrush(FromArgb(255, 40, 40, 40))
        TitleForegroundBrush = New SolidColorBrush(FromArgb(255, 164, 164, 166))

        HoverBrush = New SolidColorBrush(FromArgb(255, 48, 48, 48))
        HoverDarkBrush = New SolidColorBrush(FromArgb(255, 41, 41, 41))

        SelectedBrush = New SolidColorBrush(FromArgb(255, 96, 205, 255))
        SelectedDarkBrush = New SolidColorBrush(FromArgb(255, 80, 80, 80))


        TextBrush = New SolidColorBrush(FromArgb(255, 255, 255, 255))

        TextGrayBrush = New SolidColorBrush(FromArgb(255, 164, 164, 166))
        TextLighterBrush = New SolidColorBrush(FromArgb(255, 203, 202, 204))

        TextSelectedBrush = New SolidColorBrush(Colors.WhiteSmoke)

        RedBrush = New SolidColorBrush(FromArgb(255, 209, 52, 56))
        GreenBrush = New SolidColorBrush(FromArgb(255, 73, 130, 5))
        ' Published as ThemeGreenDark by the call below. SetThemeResources then overwrites the
        ' field with DarkerColorOf(GreenBrush), so afterward the field no longer holds this brush.
        GreenDarkBrush = New SolidColorBrush(FromArgb(255, 11, 106, 11))

        ChatBackgroundSent = New SolidColorBrush(FromArgb(255, 47, 47, 73))
        ChatBackgroundReceived = New SolidColorBrush(FromArgb(255, 41, 41, 41))
        ' Shares the GreenBrush and RedBrush objects set just above, so these two lines must stay
        ' after those assignments.
        ChatBackgroundNotification = GreenBrush
        ChatBackgroundError = RedBrush

        BlockSelectedBrush = New SolidColorBrush(FromArgb(255, 50, 91, 109))
        BlockHoverBrush = New SolidColorBrush(FromArgb(255, 61, 61, 61))
        BlockHoverTextBrush = New SolidColorBrush(Colors.White)
        BlockBackgroundBrush = New SolidColorBrush(FromArgb(255, 31, 31, 31))

        ' Aliases set after the title and text brushes, so the toolbar follows this theme.
        ToolbarBackgroundBrush = TitleBackgroundBrush
        ToolbarForegroundBrush = TextLighterBrush

        GridHoverColor = FromArgb(255, 230, 231, 239)
        GridSelectedColor = FromArgb(255, 63, 63, 64)


        SetThemeResources()

    End Sub


    ''' <summary>
    ''' Windows 11 light palette; SelectedTheme Windows11 gives a corner radius of 4. Like the dark
    ''' variant, it leaves MessageBarBackgroundBrush as the previous theme set it.
    ''' </summary>
    Public Sub SetWindows11LightTheme()

        On Error Resume Next

        SelectedTheme = ThemeStyle.Windows11

        BackgroundDarkestColor = FromArgb(255, 255, 255, 255)

        ' ACTUAL WINDOWS 11 light THEME
        BackgroundBrush = New SolidColorBrush(FromArgb(255, 249, 249, 249))
        BackgroundFormBrush = New SolidColorBrush(FromArgb(255, 249, 249, 249))

        TitleBackgroundBrush = New SolidColorBrush(FromArgb(255, 249, 249, 249))

        ExplorerBackgroundBrush = New SolidColorBrush(FromArgb(255, 249, 249, 249))


        ' The same color as the other backgrounds here, so MainWindowBackground, which
        ' SetThemeResources takes from this brush, matches ThemeBackground.
        BackgroundDarkerBrush = New SolidColorBrush(FromArgb(255, 249, 249, 249))
        BackgroundDarkestBrush = New SolidColorBrush(BackgroundDarkestColor)

        SeparatorColorLight = FromArgb(255, 229, 229, 229)
        SeparatorBrush = New SolidColorBrush(FromArgb(255, 204, 206, 219))
        SeparatorBrushGrey = New SolidColorBrush(FromArgb(255, 230, 231, 232))
        SeparatorBrushLight = New SolidColorBrush(SeparatorColorLight)

        TitleButtonHoverBrush = New SolidColorBrush(FromArgb(255, 119, 121, 191))
        TitleForegroundBrush = New SolidColorBrush(FromArgb(255, 30, 30, 30))

        HoverBrush = New SolidColorBrush(FromArgb(255, 234, 234, 234))
        HoverDarkBrush = New SolidColorBrush(FromArgb(255, 28, 151, 234))

        SelectedBrush = New SolidColorBrush(FromArgb(255, 0, 122, 204))
        SelectedDarkBrush = New SolidColorBrush(FromArgb(255, 204, 206, 219))


        TextBrush = New SolidColorBrush(FromArgb(255, 64, 64, 64))
        TextGrayBrush = New SolidColorBrush(FromArgb(255, 130, 130, 144))
        TextLighterBrush = New SolidColorBrush(FromArgb(255, 30, 30, 30))

        TextSelectedBrush = New SolidColorBrush(Colors.Black)

        ChatBackgroundSent = New SolidColorBrush(FromArgb(255, 230, 242, 250))
        ChatBackgroundReceived = New SolidColorBrush(FromArgb(255, 225, 225, 225))

        ChatBackgroundError = New SolidColorBrush(Colors.LightCoral)
        ChatBackgroundNotification = New SolidColorBrush(Colors.LightGreen)
        RedBrush = New SolidColorBrush(FromArgb(255, 233, 0, 27))
        GreenBrush = New SolidColorBrush(FromArgb(255, 118, 183, 42))

        GridHoverColor = FromArgb(255, 230, 242, 250)
        GridSelectedColor = FromArgb(255, 201, 222, 245)

        BlockSelectedBrush = New SolidColorBrush(FromArgb(255, 229, 229, 229))

        ' Shares the HoverBrush object set above, so ThemeHover and ThemeBlockHover publish one
        ' brush; keep this line after the HoverBrush line.
        BlockHoverBrush = HoverBrush
        BlockHoverTextBrush = New SolidColorBrush(Colors.Black)

        BlockBackgroundBrush = New SolidColorBrush(FromArgb(255, 251, 251, 251))

        ToolbarBackgroundBrush = TitleBackgroundBrush
        ToolbarForegroundBrush = TextLighterBrush

        SetThemeResources()

    End Sub

    ''' <summary>
    ''' Writes Color, Double, Boolean and CornerRadius values straight to the dictionary, so an
    ''' exception there propagates to the caller. Brushes go through the default Resource property,
    ''' whose setter discards exceptions. Assigning a new object to a key updates elements that use
    ''' it as a DynamicResource, while values already read as StaticResource keep the old object.
    ''' </summary>
    Public Sub SetThemeResources()

        Application.Current.Resources("ThemeDarkest") = BackgroundDarkestColor

        Application.Current.Resources("ThemeGridHover") = GridHoverColor
        Application.Current.Resources("ThemeGridSelected") = GridSelectedColor

        ' Stores the brush's Color rather than the brush, so reading this key back through
        ' Resource fails the cast and returns Nothing.
        Application.Current.Resources("MainWindowBackground") = BackgroundDarkerBrush.Color


        Application.Current.Resources("Opacity") = dblOpacity
        Application.Current.Resources("Transparent") = blnTransparent

        ' set corner radius based on theme
        If SelectedTheme = ThemeStyle.Windows11 Or SelectedTheme = ThemeStyle.Windows11Dark Then
            ' Windows11 and Windows11Dark get a uniform radius of 4 on every corner; Light, Dark
            ' and Blue get square corners.
            Application.Current.Resources("ThemeCornerRadius") = New CornerRadius(4)
        Else
            Application.Current.Resources("ThemeCornerRadius") = New CornerRadius(0)

        End If

        ' Me(...) calls the default Resource property; each line replaces the object under that
        ' key with the field's current brush.
        Me("ThemeRed") = RedBrush
        Me("ThemePurple") = PurpleBrush
        Me("ThemeGreen") = GreenBrush
        Me("ThemeYellow") = YellowBrush
        Me("ThemeBlack") = BlackBrush
        Me("ThemeBlue") = BlueBrush
        Me("ThemeGray") = GrayBrush

        Me("ThemeYellowDark") = YellowDarkBrush
        Me("ThemeYellowLight") = YellowLightBrush
        Me("ThemeGreenDark") = GreenDarkBrush


        Me("ThemeBackground") = BackgroundBrush
        Me("ThemeBackgroundDarker") = BackgroundDarkerBrush
        Me("ThemeBackgroundDarkest") = BackgroundDarkestBrush

        Me("ThemeSeparator") = SeparatorBrush
        Me("ThemeSeparatorLight") = SeparatorBrushLight
        Me("ThemeSeparatorGray") = SeparatorBrushGrey

        Me("ThemeExplorerBackground") = ExplorerBackgroundBrush

        Me("ThemeHover") = HoverBrush
        Me("ThemeHoverDark") = HoverDarkBrush
        Me("ThemeSelected") = SelectedBrush
        Me("ThemeSelectedDark") = SelectedDarkBrush

        Me("ThemeBlockSelected") = BlockSelectedBrush
        Me("ThemeBlockHover") = BlockHoverBrush
        Me("ThemeBlockHoverText") = BlockHoverTextBrush
        Me("ThemeBlockBackground") = BlockBackgroundBrush


        Me("ThemeText") = TextBrush
        Me("ThemeTextLight") = TextLighterBrush
        Me("ThemeTextGray") = TextGrayBrush
        Me("ThemeTextSelected") = TextSelectedBrush

        Me("ThemeFormBackground") = BackgroundFormBrush
        Me("ThemeMessageBarBackground") = MessageBarBackgroundBrush

        Me("ThemeTitleBackground") = TitleBackgroundBrush
        Me("ThemeTitleHover") = TitleButtonHoverBrush
        Me("ThemeTitleForeground") = TitleForegroundBrush

        Me("ThemeToolbarBackground") = ToolbarBackgroundBrush
        Me("ThemeToolbarForeground") = ToolbarForegroundBrush

        ' Runs after ThemeGreenDark was already published above, so the resource keeps the earlier
        ' brush and this derived one reaches it only on the next SetThemeResources call.
        GreenDarkBrush = DarkerColorOf(GreenBrush)

    End Sub

    ''' <summary>
    ''' Reads AssignToBrush's color. No setter changes that brush, so this stays Colors.Blue unless
    ''' other code replaces the field.
    ''' </summary>
    Public ReadOnly Property AssignToColor As Color
        Get
            Return AssignToBrush.Color
        End Get

    End Property


    ''' <summary>
    ''' Default property, so Me("Key") or instance("Key") reaches Application.Current.Resources,
    ''' relying on late conversion from Object. The getter returns Nothing for a missing key, for a
    ''' non-brush value such as the Color under ThemeDarkest, or when there is no current
    ''' Application. The setter swallows every exception, so a failed write leaves the old entry
    ''' without notice.
    ''' </summary>
    Default Public Property Resource(ByVal ResourceName As String) As SolidColorBrush
        Get
            Try
                Return Application.Current.Resources(ResourceName)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal value As SolidColorBrush)
            Try
                Application.Current.Resources(ResourceName) = value
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Parses a color string with WPF's BrushConverter; for example "#FF0000" gives an opaque red
    ''' SolidColorBrush. Nothing or text it cannot parse returns Nothing instead of throwing.
    ''' </summary>
    Private Function FromHex(ByVal Hex As String) As SolidColorBrush

        Try
            Return New BrushConverter().ConvertFrom(Hex)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Formats red, green and blue as two uppercase hex digits each and drops alpha; RGB 233, 0, 27
    ''' gives "#E9001B". A Nothing brush throws NullReferenceException, because nothing here catches
    ''' it.
    ''' </summary>
    Public ReadOnly Property HTMLColor(Sc As SolidColorBrush) As String
        Get
            Return "#" + String.Format("{0:X2}{1:X2}{2:X2}", Sc.Color.R, Sc.Color.G, Sc.Color.B)
        End Get
    End Property

    ''' <summary>
    ''' Copies the ARGB bytes into a System.Drawing.Color, lightens it with Windows Forms
    ''' ControlPaint.Light and copies the result back, including the alpha ControlPaint returns.
    ''' Each call returns a new brush, and the argument is only read.
    ''' </summary>
    Public ReadOnly Property LighterColorOf(ForColor As SolidColorBrush) As SolidColorBrush
        Get
            Dim ThemeDrawingColor = System.Drawing.Color.FromArgb(ForColor.Color.A, ForColor.Color.R, ForColor.Color.G, ForColor.Color.B)

            ' Forms resolves to System.Windows.Forms through the System.Windows import, so the
            ' project needs the Windows Forms and System.Drawing references.
            ThemeDrawingColor = Forms.ControlPaint.Light(ThemeDrawingColor)

            Return New SolidColorBrush(FromArgb(ThemeDrawingColor.A, ThemeDrawingColor.R, ThemeDrawingColor.G, ThemeDrawingColor.B))
        End Get
    End Property

    ''' <summary>
    ''' The same round trip with ControlPaint.Dark; SetThemeResources uses it to rebuild
    ''' GreenDarkBrush from GreenBrush.
    ''' </summary>
    Public ReadOnly Property DarkerColorOf(ForColor As SolidColorBrush) As SolidColorBrush
        Get
            Dim ThemeDrawingColor = System.Drawing.Color.FromArgb(ForColor.Color.A, ForColor.Color.R, ForColor.Color.G, ForColor.Color.B)

            ThemeDrawingColor = Forms.ControlPaint.Dark(ThemeDrawingColor)

            Return New SolidColorBrush(FromArgb(ThemeDrawingColor.A, ThemeDrawingColor.R, ThemeDrawingColor.G, ThemeDrawingColor.B))
        End Get
    End Property

End Class
