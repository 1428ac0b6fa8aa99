Public Class EnemyFleet
End Class
