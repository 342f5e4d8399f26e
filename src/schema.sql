CREATE TABLE IF NOT EXISTS archive (
  packedTime BIGINT PRIMARY KEY,
  recdate BIGINT,
  recdateTZ CHAR(12),
  archiveInterval TINYINT UNSIGNED,
  barometer FLOAT, sealevelpressure FLOAT, insideTemp FLOAT, insideHum FLOAT, outsideTemp FLOAT, outsideHum FLOAT, prose FLOAT, windchill FLOAT, windDirection FLOAT,
  hiWindSpeed FLOAT, windSpeed FLOAT, rain_total FLOAT, rain FLOAT, cloudbase FLOAT, outheatindex FLOAT, solarRad FLOAT, UV FLOAT,
  ch1temperature FLOAT, ch1humidity FLOAT, ch2temperature FLOAT, ch2humidity FLOAT, ch3temperature FLOAT, ch3humidity FLOAT
);
CREATE TABLE IF NOT EXISTS minmax (
  jour CHAR(8) PRIMARY KEY,
  tmin FLOAT,
  tmax FLOAT
);
