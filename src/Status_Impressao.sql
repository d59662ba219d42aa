CREATE TABLE [Status Impressão] (
    Contador INT IDENTITY(1,1) PRIMARY KEY,
    Destino VARCHAR(100),
    Impresso BIT,
    Data DATETIME,
    Guid VARCHAR(40)
)
