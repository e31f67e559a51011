-- X9ImageClearing: the task queue X9TaskQueue/DbTaskQueue use (web site and service put tasks on
-- it, the service's workers take them off). SQL Server's Service Broker can't be had here, so the
-- queue is the table path (@useServiceBroker is accepted and the tables are used either way): one
-- table per EQueueType value, first in, first out.
-- _fnIsServiceBrokerEnabled answers no on a fresh database; _EnableServiceBroker, which the
-- service calls at its start when the answer is no (as it would run ALTER DATABASE ... SET
-- ENABLE_BROKER), turns the queue on, and the answer is yes from then on.

CREATE FUNCTION _taskqueue_table(nqueue int) RETURNS text LANGUAGE plpgsql IMMUTABLE AS $$
#variable_conflict use_column
BEGIN
  RETURN CASE nqueue WHEN 1 THEN '_taskqueue_export' WHEN 2 THEN '_taskqueue_fileload' WHEN 3 THEN '_taskqueue_letter'
                     WHEN 4 THEN '_taskqueue_validation' WHEN 5 THEN '_taskqueue_prefileload'
                     WHEN 6 THEN '_taskqueue_suspectload' END;
END $$;

-- Puts a task message on queue @nQueue; RETURN 0 when it is queued.
CREATE FUNCTION _tasksend(nqueue int DEFAULT NULL, useservicebroker boolean DEFAULT NULL, messagexml text DEFAULT NULL,
  OUT return_value int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE t text := _taskqueue_table(nqueue);
BEGIN
  IF t IS NULL THEN RAISE EXCEPTION 'Unknown task queue %', nqueue; END IF;
  IF messagexml IS NULL OR messagexml = '' THEN return_value := 1; RETURN; END IF;
  EXECUTE format('INSERT INTO %I (messagexml) VALUES ($1)', t) USING messagexml;
  return_value := 0;
END $$;

-- Takes the oldest task message off queue @nQueue into @MessageXML ('' when the queue is empty).
CREATE FUNCTION _taskreceive(nqueue int DEFAULT NULL, useservicebroker boolean DEFAULT NULL, INOUT messagexml text DEFAULT NULL)
 LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE t text := _taskqueue_table(nqueue);
BEGIN
  IF t IS NULL THEN RAISE EXCEPTION 'Unknown task queue %', nqueue; END IF;
  EXECUTE format('DELETE FROM %1$I WHERE taskid = (SELECT q.taskid FROM %1$I q ORDER BY q.taskid LIMIT 1 FOR UPDATE SKIP LOCKED)
                  RETURNING messagexml', t) INTO messagexml;
  messagexml := coalesce(messagexml, '');
END $$;

CREATE FUNCTION _fnisservicebrokerenabled() RETURNS boolean
 LANGUAGE sql STABLE AS $$ SELECT coalesce((SELECT brokerenabled FROM _dbversion WHERE id = 1), false) $$;
CREATE FUNCTION _enableservicebroker(OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (UPDATE _dbversion SET brokerenabled = true WHERE id = 1 RETURNING 1) SELECT count(*)::int FROM x $$;
-- SQL Server's version ends the other sessions so the broker can be enabled; nothing here holds
-- the queue tables that way, so there is no one to disconnect.
CREATE FUNCTION _disconnectusers() RETURNS void LANGUAGE sql AS $$ SELECT $$;
