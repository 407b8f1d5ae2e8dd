-- System (eBook) database: the book catalogue and the tables of the registered books.
CREATE TABLE p_Bloques (
    ID INT NOT NULL PRIMARY KEY
)
GO
