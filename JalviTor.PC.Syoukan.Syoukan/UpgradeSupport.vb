Option Strict Off
Option Explicit On

''' <summary>
''' Holds the shared DAO engine instance, created when the module loads.
''' </summary>
Module UpgradeSupport

	'警告！このモジュールを削除しないでください。
	'Visual Basic Upgrade 用にサポート外プロパティを保存する必要があります。


	'* DAO データベース エンジンに接続する
	Friend DAODBEngine_definst As DAO.DBEngine = New DAO.DBEngineClass()
End Module
