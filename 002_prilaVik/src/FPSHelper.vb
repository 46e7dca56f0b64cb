Public Class FPSHelper

    End Class
