<?xml version="1.0"?>
<stations>
<station><player>AOL</player><genre>Classic Rock</genre><station_id>classicrock128</station_id><station_desc>Classic Rock Hits</station_desc></station>
<station><player>AOL</player><genre>Alternative</genre><station_id>altrock128</station_id><station_desc>Alt Rock & Indie</station_desc></station>
<station><player>AOL</player><genre>Eclectic</genre><station_id>eclectic23kmono</station_id><station_desc>Eclectic Mix</station_desc></station>
<station><player>YAHOO</player><genre>Jazz</genre><station_id>smoothjazz</station_id><station_desc>Smooth Jazz</station_desc></station>
<station><player>YAHOO</player><genre>Country</genre><station_id>todayscountry</station_id><station_desc>Today's Country</station_desc></station>
</stations>
