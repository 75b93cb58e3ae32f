Partial Friend Class LicenseManager
    Partial Friend Class ApplicationEntry
        Partial Friend Class LicenseOption
            ''' <summary>
            ''' 変更情報を保持するEnum
            ''' </summary>
            ''' <remarks></remarks>
            Private Enum ChangeEnum
                ''' <summary>オプションID</summary>
                OptionId
                ''' <summary>オプション名</summary>
                OptionName
                ''' <summary>オプション使用可否状態</summary>
                Status
            End Enum
        End Class

    End Class

End Class
