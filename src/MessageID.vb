''' <summary>
''' Messages that the library reports itself; each label is the message text.
''' </summary>
Public Enum MessageID
    <LabeledEnum("ネットワークに接続されていないため、{0}を実行できません。")> S1DSM2001E
    <LabeledEnum("プロキシ設定を取得できませんでした。")> S1CLM0022E
    <LabeledEnum("{0}を確認できないため処理を中止しました。(お知らせ番号:{1})")> S1DSM3011E
    <LabeledEnum("{0}でエラーが発生しました。")> S1DSM2002E
    <LabeledEnum("{0}がタイムアウトしました。")> S1ACM0001E
    <LabeledEnum("請求受付システムとの通信に失敗しました。")> S1CLM0015E
    <LabeledEnum("{0}の応答を読み取れませんでした。")> S1CLM0016E
    <LabeledEnum("想定外の形式の応答を受信しました。(Content-Type:{0})")> ContentType
    <LabeledEnum("{0}が見つかりません。{1}")> S1DSM1010E
End Enum
