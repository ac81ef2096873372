// Stand-in for the dsh harness plugin "dshl-orb-agent", the floating orb backend that a dsh instance offers to the DSHL
// launcher over the launcher link (orb.prepare, orb.status, orb.avatar, ...). The harness and the real plugin can't be
// had here; DSHL only checks that this package (0.2.3) is installed and listed in the profile's bundles, so this
// stand-in does nothing and registers no orb methods.
'use strict';
const { name, version } = require('./package.json');
module.exports = { name, version, standIn: true };
