''' <summary>
''' Processes of the claims reception service. The member name is sent as shoriMei.
''' </summary>
Public Enum ProcessName
    <LabeledEnum("なし")> None
    <LabeledEnum("お知らせ添付ファイルダウンロード")> OshiraseTempuFileDownload
    <LabeledEnum("お知らせ既読情報更新")> OshiraseKidokuJouhouKoushin
End Enum
