-- Global settings of the global database (168 DataConnectionProvider: Tree 'DataConnection', Token 'Connection',
-- Property = connection name, Value = Base64 of the encrypted connection; 168 ConfigurationsData: app settings).
CREATE TABLE abaSysConfig (
    Tree varchar(255) NOT NULL,
    Token varchar(255) NOT NULL,
    Property varchar(255) NOT NULL,
    Value varchar(max) NULL,
    PRIMARY KEY (Tree, Token, Property)
)
GO
