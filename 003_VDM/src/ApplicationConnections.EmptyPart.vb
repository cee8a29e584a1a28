Imports System.Data.Common
Imports System.Security.Principal
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports Microsoft.Data.SqlClient
Imports Microsoft.VisualBasic.FileIO
Imports DevExpress.XtraEditors
Imports DevExpress.Utils.Frames
Imports DevExpress.Utils.Svg.CommonSvgImages
Imports System.Text.Json
Imports System.Net.Http
Imports System.Text.Json.Serialization
Imports Newtonsoft.Json

Partial Public Class ApplicationConnections

End Class
