-- Stand-in for the planning database's update service, a separate program that refreshes the
-- bulletin sources when asked through an "acciones" row: here a trigger that answers each new
-- MDBASQLSERVER_NL action "OK" at once, with no data refreshed. Installed in the planning
-- database by basesdatos.sh.
CREATE FUNCTION responder_actualizacion() RETURNS trigger AS $$
BEGIN
    NEW."Respuesta" := 'OK';
    RETURN NEW;
END $$ LANGUAGE plpgsql;

CREATE TRIGGER actualizacion_planeamiento BEFORE INSERT ON "acciones"
    FOR EACH ROW WHEN (NEW."Accion" = 'MDBASQLSERVER_NL') EXECUTE FUNCTION responder_actualizacion();
