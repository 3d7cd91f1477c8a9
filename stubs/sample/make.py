"""Writes the sample door databases into the folder given: door.mdb (the Access side, a SQLite
file for the Jet stand-in) and door.db (the SQL Server side, database "door" of the SQL Server
stand-in), both from schema.sql with access.sql and sqlserver.sql.
Usage: python3 make.py FOLDER"""
import os
import sqlite3
import sys

here = os.path.dirname(os.path.abspath(__file__))
folder = sys.argv[1]
os.makedirs(folder, exist_ok=True)
for name, rows in (("door.mdb", "access.sql"), ("door.db", "sqlserver.sql")):
    path = os.path.join(folder, name)
    if os.path.exists(path):
        os.remove(path)
    db = sqlite3.connect(path)
    for script in ("schema.sql", rows):
        with open(os.path.join(here, script), encoding="utf-8") as f:
            db.executescript(f.read())
    db.commit()
    db.close()
