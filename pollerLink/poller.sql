-- The database Poller records into: handsets in devices, their responses in responses.
CREATE DATABASE IF NOT EXISTS poller;
CREATE TABLE IF NOT EXISTS poller.devices (
  id INT AUTO_INCREMENT PRIMARY KEY,
  uid VARCHAR(64) NOT NULL,
  notes VARCHAR(255)
);
CREATE TABLE IF NOT EXISTS poller.responses (
  device_id INT NOT NULL,
  value VARCHAR(255)
);
