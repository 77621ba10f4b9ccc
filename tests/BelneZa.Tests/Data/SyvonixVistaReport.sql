-- The report database of the try.
CREATE TABLE Events (EventId LONG, EventDate DOUBLE);
