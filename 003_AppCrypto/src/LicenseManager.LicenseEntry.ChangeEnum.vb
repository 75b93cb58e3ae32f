Partial Friend Class LicenseManager
    Partial Friend Class ApplicationEntry

        Partial Friend Class LicenseEntry
            ''' <summary>
            ''' 変更情報を保持するEnum
            ''' </summary>
            ''' <remarks></remarks>
            Private Enum ChangeEnum
                ''' <summary>バージョン</summary>
                Version
                ''' <summary>適用アプリケーション名</summary>
                ApplicationName
                ''' <summary>利用可能フラグ</summary>
                AvailableFlag
                ''' <summary>インストールディレクトリ</summary>
                InstallationDir
                ''' <summary>利用中ライセンスID</summary>
                UsingLicenseId
                ''' <summary>ライセンス有効期間</summary>
                LicenseExpirationDate
                ''' <summary>レンタル有効期間 </summary>
                LendExpirationDate
                ''' <summary>ライセンス（正規or付属）</summary>
                LicenseForm
                ''' <summary>使用許諾（オリジナル/インストーラー）　オリジナルtrue、インストーラーfalse</summary>
                OriginalFlag
                ''' <summary>送信用フラグ</summary>
                TransmitFlag
                ''' <summary>リビジョン</summary>
                Revision
            End Enum

        End Class
    End Class
End Class
