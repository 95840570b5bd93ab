<?xml version="1.0" encoding="utf-8"?>
<rates><generator>National Bank of Kazakhstan</generator><title>Official exchange rates</title><link>http://www.nationalbank.kz</link><description>Official exchange rates</description><copyright>National Bank of Kazakhstan</copyright><date>16.12.2026</date>
<item><fullname>US Dollar</fullname><title>USD</title><description>470.50</description><quant>1</quant><index>UP</index><change>+1.20</change></item>
<item><fullname>Euro</fullname><title>EUR</title><description>504.10</description><quant>1</quant><index>DOWN</index><change>-0.80</change></item>
<item><fullname>Japanese Yen</fullname><title>JPY</title><description>311.20</description><quant>100</quant><index>UP</index><change>+0.40</change></item>
</rates>
