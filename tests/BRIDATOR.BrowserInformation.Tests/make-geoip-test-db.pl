#!/usr/bin/perl
# Writes geoip-test.mmdb, the small GeoIP2 City database the GeoIP tests read
# (Debian package libmaxmind-db-writer-perl): perl make-geoip-test-db.pl
use strict;
use warnings;
use MaxMind::DB::Writer::Tree;

my %types = (
    city => 'map', continent => 'map', country => 'map', postal => 'map',
    subdivisions => ['array', 'map'], names => 'map', en => 'utf8_string',
    code => 'utf8_string', iso_code => 'utf8_string', geoname_id => 'uint32',
);
my $tree = MaxMind::DB::Writer::Tree->new(
    ip_version            => 6,
    record_size           => 24,
    database_type         => 'GeoIP2-City',
    languages             => ['en'],
    description           => { en => 'BrowserInformation test data' },
    map_key_type_callback => sub { $types{ $_[0] } },
);
$tree->insert_network('81.2.69.0/24', {
    city         => { geoname_id => 2643743, names => { en => 'London' } },
    continent    => { code => 'EU', geoname_id => 6255148, names => { en => 'Europe' } },
    country      => { iso_code => 'GB', geoname_id => 2635167, names => { en => 'United Kingdom' } },
    postal       => { code => 'SW1A' },
    subdivisions => [ { iso_code => 'ENG', geoname_id => 6269131, names => { en => 'England' } } ],
});
$tree->insert_network('89.160.20.0/24', {
    continent => { code => 'EU', geoname_id => 6255148, names => { en => 'Europe' } },
    country   => { iso_code => 'SE', geoname_id => 2661886, names => { en => 'Sweden' } },
});
open my $fh, '>:raw', 'geoip-test.mmdb' or die $!;
$tree->write_tree($fh);
close $fh;
