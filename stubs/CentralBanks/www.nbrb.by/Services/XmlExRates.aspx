<?xml version="1.0" encoding="utf-8"?>
<DailyExRates Date="12/16/2026">
<Currency Id="431"><NumCode>840</NumCode><CharCode>USD</CharCode><Scale>1</Scale><Name>US Dollar</Name><Rate>3.2637</Rate></Currency>
<Currency Id="451"><NumCode>978</NumCode><CharCode>EUR</CharCode><Scale>1</Scale><Name>Euro</Name><Rate>3.5301</Rate></Currency>
<Currency Id="508"><NumCode>392</NumCode><CharCode>JPY</CharCode><Scale>100</Scale><Name>Japanese Yen</Name><Rate>2.1734</Rate></Currency>
</DailyExRates>
