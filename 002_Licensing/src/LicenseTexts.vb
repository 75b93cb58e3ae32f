''' <summary>
''' The launcher's own texts. None is decoded here: a member returns what a path, a format or the
''' code itself needs, and otherwise its own name as a neutral placeholder (captions, messages,
''' command and action words, registry key and value names).
''' </summary>
Friend Module LicenseTexts

    ''' <summary>The same separator, where a folder or a registry key path is joined.</summary>
    Friend Function gn() As String
        Return DirSeparator()
    End Function

    ''' <summary>Finds the key file that LicenseManager.StartSession names: the application ID and this ending.</summary>
    Friend Function Ί() As String
        Return Π()
    End Function

    Friend Function Έ() As String
        Return NameOf(Έ)
    End Function

    Friend Function Ή() As String
        Return NameOf(Ή)
    End Function

    Friend Function gs() As String
        Return NameOf(gs)
    End Function

    ''' <summary>Compared with upper-cased registry text.</summary>
    Friend Function gt() As String
        Return NameOf(gt).ToUpper()
    End Function

    Friend Function Α() As String
        Return NameOf(Α)
    End Function

    Friend Function Β() As String
        Return NameOf(Β)
    End Function

    ''' <summary>Number format of the minor version.</summary>
    Friend Function Γ() As String
        Return "0"
    End Function

    Friend Function Δ() As String
        Return NameOf(Δ)
    End Function

    Friend Function Ε() As String
        Return NameOf(Ε)
    End Function

    Friend Function ΐ() As String
        Return NameOf(ΐ)
    End Function

    Friend Function Ό() As String
        Return NameOf(Ό)
    End Function

    Friend Function Ύ() As String
        Return NameOf(Ύ)
    End Function

    Friend Function Ώ() As String
        Return NameOf(Ώ)
    End Function

    Friend Function LabelFontName() As String
        Return NameOf(LabelFontName)
    End Function

    Friend Function FirstLabelName() As String
        Return NameOf(FirstLabelName)
    End Function

    Friend Function FirstLabelText() As String
        Return NameOf(FirstLabelText)
    End Function

    Friend Function SecondLabelName() As String
        Return NameOf(SecondLabelName)
    End Function

    Friend Function SecondLabelText() As String
        Return NameOf(SecondLabelText)
    End Function

    Friend Function ThirdLabelName() As String
        Return NameOf(ThirdLabelName)
    End Function

    Friend Function ThirdLabelText() As String
        Return NameOf(ThirdLabelText)
    End Function

    Friend Function OpenButtonName() As String
        Return NameOf(OpenButtonName)
    End Function

    Friend Function OpenButtonText() As String
        Return NameOf(OpenButtonText)
    End Function

    Friend Function EndButtonName() As String
        Return NameOf(EndButtonName)
    End Function

    Friend Function EndButtonText() As String
        Return NameOf(EndButtonText)
    End Function

    Friend Function DialogName() As String
        Return NameOf(DialogName)
    End Function

    ''' <summary>
    ''' What the update dialog's Open button starts. Mono cannot start an address through the shell, so
    ''' on this machine it is the program that opens addresses (installed with xdg-utils).
    ''' </summary>
    Friend Function UpdateUrl() As String
        Return "xdg-open"
    End Function

    ''' <summary>The ending of the key file name after the application ID.</summary>
    Friend Function Π() As String
        Return NameOf(Π)
    End Function

    Friend Function Ζ() As String
        Return NameOf(Ζ)
    End Function

    Friend Function Η() As String
        Return NameOf(Η)
    End Function

    Friend Function Θ() As String
        Return NameOf(Θ)
    End Function

    Friend Function Ι() As String
        Return NameOf(Ι)
    End Function

    Friend Function Κ() As String
        Return NameOf(Κ)
    End Function

    Friend Function Λ() As String
        Return NameOf(Λ)
    End Function

    Friend Function Μ() As String
        Return NameOf(Μ)
    End Function

    ''' <summary>Default of the saved slot, converted to a number.</summary>
    Friend Function Ξ() As String
        Return "0"
    End Function

    Friend Function Ο() As String
        Return NameOf(Ο)
    End Function

    ''' <summary>Separates the folders of a path on this machine (and the keys of a registry path).</summary>
    Friend Function DirSeparator() As String
        Return System.IO.Path.DirectorySeparatorChar
    End Function

    ''' <summary>Part of the name of the licensed application's library file beside the launcher.</summary>
    Friend Function LibraryFileMarker() As String
        Return NameOf(LibraryFileMarker)
    End Function

    Friend Function ManualCheckCommand() As String
        Return NameOf(ManualCheckCommand)
    End Function

    Friend Function UserCanceledMessage() As String
        Return NameOf(UserCanceledMessage)
    End Function

    Friend Function CheckLicCommand() As String
        Return NameOf(CheckLicCommand)
    End Function

    ''' <summary>Compared with the lower-cased action.</summary>
    Friend Function SilentAction() As String
        Return NameOf(SilentAction).ToLower()
    End Function

    Friend Function CacKeyPrefix() As String
        Return NameOf(CacKeyPrefix)
    End Function

    Friend Function CacKeyVersionPart() As String
        Return NameOf(CacKeyVersionPart)
    End Function

    Friend Function CacValueName1() As String
        Return NameOf(CacValueName1)
    End Function

    Friend Function CacValueName2() As String
        Return NameOf(CacValueName2)
    End Function

End Module
