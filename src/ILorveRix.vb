''' <summary>
''' The body-reading operations of GFSBLL that take the request JSON, the expected field names and
''' the same names as one string.
''' </summary>
Public Interface ILorveRix
    ''' <summary>
    ''' All ten members share one signature: the same three parameter types and a String result. A
    ''' class that implements the interface must declare each member with exactly these types, so
    ''' changing the parameters of any member here means changing them in every implementing class
    ''' too.
    ''' </summary>
    Function BMonthlyAUM(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
    Function BCommissiondetails(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
    Function BAgentDownline(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
    Function GetUserLoginnew_v17_Ver1(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
    Function UpdateDeviceIMEI(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
    Function BPrimaryPANUpdate(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
    Function BGetForgotPassword_New(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
    Function BGetForgotUsername_new(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
    Function BGetemailOtp(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
    Function BResetPassword(ByVal paramstr As String, ByVal paramvalAry As String(), ByVal paramtext As String) As String
End Interface
