#!/bin/sh
# Stands in for the RFID reader: listens on 127.0.0.1:5084, shows what the controller sends,
# and sends each line typed (EPC hex strings, separated by spaces) as one batch of reads.
exec nc -lk 127.0.0.1 5084
