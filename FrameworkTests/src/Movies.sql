-- The fixture that the data access tests read; loaded by the README's test command.
CREATE DATABASE IF NOT EXISTS framework;
USE framework;
DROP TABLE IF EXISTS Movies;
CREATE TABLE Movies (MovieID INT PRIMARY KEY, Title VARCHAR(100) NOT NULL, ReleaseYear INT NOT NULL);
INSERT INTO Movies VALUES (1, 'Metropolis', 1927), (2, 'Casablanca', 1942), (3, 'Vertigo', 1958);
DROP PROCEDURE IF EXISTS GetMoviesBefore1950;
CREATE PROCEDURE GetMoviesBefore1950() SELECT Title FROM Movies WHERE ReleaseYear < 1950 ORDER BY MovieID;
CREATE USER IF NOT EXISTS 'framework'@'localhost' IDENTIFIED BY 'framework';
GRANT ALL ON framework.* TO 'framework'@'localhost';
