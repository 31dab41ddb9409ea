document.title = "RKV View";
