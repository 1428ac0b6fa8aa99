Public Class EnemyShip
End Class
