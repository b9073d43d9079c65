^XA^FO50,50^FDFirst label^FS^XZ
^XA^FO50,50^FDSecond label^FS^XZ
