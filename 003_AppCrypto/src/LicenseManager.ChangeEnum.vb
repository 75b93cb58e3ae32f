Partial Friend Class LicenseManager

    ''' <summary>
    ''' 構成ファイルに書き込む情報の状態
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum ChangeEnum
        ''' <summary>利用者ID</summary>
        UserID
        ''' <summary>利用者ロングID</summary>
        UserLongID
        ''' <summary>パスワード</summary>
        Password
        ''' <summary>固有コード</summary>
        PcUniqueCode
    End Enum

End Class
