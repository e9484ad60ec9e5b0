' motore di script passato a Init dal chiamante
Public Interface INT__SCRIPT
End Interface
