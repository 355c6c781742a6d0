-- Database-level set-up of a new company, run by Crear Empresa before the template is restored
-- over it. The program puts the company's name in place of ##EMPRESA## and its data folder (ending
-- in a separator) in place of ##PATH##.
IF NOT EXISTS (SELECT NAME FROM MASTER..SYSDATABASES WHERE NAME = '##EMPRESA##')
CREATE DATABASE ##EMPRESA## ON (NAME = '##EMPRESA##_Data', FILENAME = '##PATH####EMPRESA##_DATA.mdf') LOG ON (NAME = '##EMPRESA##_Log', FILENAME = '##PATH####EMPRESA##_LOG.ldf')
