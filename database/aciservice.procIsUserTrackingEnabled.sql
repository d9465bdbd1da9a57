SELECT EnableUserTracking FROM StatsSettings WHERE ID = 1;
