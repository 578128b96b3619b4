Imports PrivoNix.Dashboards

Namespace Dashboards

    Partial Public Class SqlDashboards
        Implements IDashboards

    End Class

End Namespace
