CREATE TABLE GuidTest (my_pk uuid PRIMARY KEY, my_Name varchar(250));
