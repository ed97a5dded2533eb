<?php
// Stand-in for the web app's database settings; the web app is another program of the deployment.
// MiroTix reads this file in PostgreSQL mode and turns to SQL Server when its driver is named here.
return [
    'type'     => 'pgsql',
    'hostname' => '127.0.0.1',
    'hostport' => '5432',
];
